' Holds the ID of one control and shows it in the designer as an expandable object.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.WebControls
<TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class HiddenControl
    Private ctrlId As String
    <NotifyParentProperty(True), Category("ControlId")> _
    Public Property ControlId() As String
        Get
            Return ctrlId
        End Get
        Set(ByVal Value As String)
            ctrlId = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the ID, so collection editors label each entry by it. It is Nothing until ControlId
    ''' is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ctrlId
    End Function
End Class
