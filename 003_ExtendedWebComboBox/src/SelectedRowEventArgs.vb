' Event data that carries a selected row's cell values as an ArrayList and returns it unchanged
' through Cells.
Imports System.Web.UI.WebControls
Public Class SelectedRowEventArgs
    Inherits EventArgs
    Private selectedRow As ArrayList
    Public Sub New(ByVal row As ArrayList)
        selectedRow = row
    End Sub
    Public ReadOnly Property Cells() As ArrayList
        Get
            Return selectedRow
        End Get
    End Property
End Class
