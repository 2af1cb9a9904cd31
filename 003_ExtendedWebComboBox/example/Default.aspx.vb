''' <summary>
''' Binds the combo box to a few customers on the first load and shows the cells of the row that is
''' clicked, or the text that is submitted.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Protected WithEvents mcCustomers As MultiColumnComboBox
    Protected WithEvents btnSubmit As Button
    Protected lblSelection As Label

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim customers As New DataTable("Customers")
            customers.Columns.Add("Name")
            customers.Columns.Add("Code")
            customers.Columns.Add("City")
            customers.Rows.Add("Ada Lovelace", "ADA", "London")
            customers.Rows.Add("Alan Turing", "ALT", "Manchester")
            customers.Rows.Add("Grace Hopper", "GRH", "New York")
            customers.Rows.Add("Marie Curie", "MCU", "Paris")
            mcCustomers.DataSource = customers
            mcCustomers.DataBind()
        End If
    End Sub

    Private Sub mcCustomers_RowSelectionChanged(ByVal sender As LinkButton, ByVal args As SelectedRowEventArgs) Handles mcCustomers.RowSelectionChanged
        lblSelection.Text = "Selected: " & String.Join(", ", args.Cells.ToArray())
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSubmit.Click
        If IsValid Then
            lblSelection.Text = "Submitted: " & mcCustomers.TextBox.Text
        End If
    End Sub
End Class
