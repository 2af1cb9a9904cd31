' Template for a DataGrid column that adds a LinkButton to item rows only, and header and footer
' rows get no controls. InstantiateIn creates the button and wires DataBind, which fills the
' button's text from a named field of the row being bound. The grid's data items must be
' DataRowView objects, or the cast in DataBind fails.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

Class SearchGridTemplateColumn
    Implements ITemplate

    Private templateType As ListItemType
    Private columnName As String
    ''' <summary>
    ''' Default ID for each link button, unless the three-argument constructor supplies another.
    ''' </summary>
    Private ctrlId As String = "lkSelect"

    Public Sub New(ByVal type As ListItemType, ByVal ColName As String)
        templateType = type
        columnName = ColName
    End Sub
    Public Sub New(ByVal type As ListItemType, ByVal ColName As String, ByVal id As String)
        Me.New(type, ColName)
        ctrlId = id
    End Sub
    Protected Sub DataBind(ByVal sender As Object, ByVal e As EventArgs)
        Dim ctl As LinkButton
        Dim container As DataGridItem
        Dim value As Object
        ctl = CType(sender, LinkButton)
        ctl.CausesValidation = False
        container = CType(ctl.NamingContainer, DataGridItem)
        value = CType(container.DataItem, DataRowView).Row(columnName)
        ' DBNull or whitespace-only values give empty text. Other values are cast to String
        ' untrimmed, so " A " stays " A ".
        If Convert.IsDBNull(value) OrElse value.ToString.Trim.Length = 0 Then
            ctl.Text = String.Empty
        Else
            ctl.Text = CType(value, String)
        End If
    End Sub
    Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
        Dim linkbutton As LinkButton
        Select Case templateType
            Case ListItemType.Header
            Case ListItemType.Footer
            Case ListItemType.Item
                linkbutton = New LinkButton
                AddHandler linkbutton.DataBinding, AddressOf DataBind
                linkbutton.ID = ctrlId
                container.Controls.Add(linkbutton)
        End Select
    End Sub

End Class
