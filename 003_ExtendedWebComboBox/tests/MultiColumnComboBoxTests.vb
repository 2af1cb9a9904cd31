Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class MultiColumnComboBoxTests
    Implements IClassFixture(Of SiteHost)

    Private ReadOnly site As SiteHost

    Public Sub New(ByVal site As SiteHost)
        Me.site = site
    End Sub

    <Fact>
    Public Sub PageRendersTheBoundRowsAndLoadsTheScriptThatTheyCall()
        Dim html As String = WebUtility.HtmlDecode(site.Get("Default.aspx"))
        ' The Grace Hopper row is the third bound row; the row-click test below posts ctl02 and
        ' gets Alan Turing, the second row.
        Assert.Contains(">Grace Hopper</a></td><td><a id=""mcCustomers_dgSearch_ctl03_lkSelect_2""", html)
        Assert.Contains("<input type=""text"" name=""mcCustomers$txtData"" id=""mcCustomers_txtData""", html)
        Assert.Contains("showIntellisense('divmcCustomers','mcCustomers_txtData','mcCustomers_dgSearch','ddlCountry',1)", html)
        ' setData carries GRH, the Code value of that row, and the last argument of
        ' showIntellisense is 1, the position of Code in the Name, Code, City order of the bound
        ' table.
        Assert.Contains("setData('mcCustomers_txtData','GRH')", html)
        Assert.Contains("onDownArrowBtnClick('divmcCustomers','ddlCountry');", html)
        Assert.Contains("onLostFocus('divmcCustomers','ddlCountry');", html)

        ' The script URL is taken from the page's WebResource.axd tag, without its leading slash
        ' because BaseUrl already ends with one; if no tag matches, Value is empty and the site
        ' root is fetched instead.
        Dim script As String = site.Get(Regex.Match(html, "<script src=""/(WebResource\.axd[^""]+)""").Groups(1).Value)
        ' Each handler the markup calls must be defined with exactly this parameter list, so
        ' renaming a parameter in the script breaks the test.
        For Each name As String In {"onDownArrowBtnClick(divId, hiddenIds)", "showIntellisense(divId, textBoxId, gridId, hiddenIds, keyIndex)",
                                    "setData(textBoxId, text)", "onLostFocus(divId, hiddenIds)"}
            Assert.Contains("function " & name, script)
        Next
    End Sub

    <Fact>
    Public Sub EachBoxOfAPageUsesItsOwnTextBoxId()
        Dim html As String = WebUtility.HtmlDecode(site.Get("TwoBoxes.aspx"))
        For Each box As String In {"first", "second"}
            Assert.Contains("id=""" & box & "_txtData""", html)
            ' Each box's ids carry its own ID as prefix; both boxes have no hidden controls,
            ' giving '', and their only column, Code, is the key at position 0.
            Assert.Contains("showIntellisense('div" & box & "','" & box & "_txtData','" & box & "_dgSearch','',0)", html)
            Assert.Contains("setData('" & box & "_txtData','A1')", html)
        Next
    End Sub

    <Fact>
    Public Sub ValidatorRejectsAnEmptyTextBoxOnlyWhenEnabled()
        Dim page As String = site.Get("Default.aspx")
        ' An empty text box must show the validation summary message; a non-empty one passes
        ' IsValid, and btnSubmit_Click echoes the text.
        Dim html As String = site.PostBack("Default.aspx", page, "btnSubmit", "Submit", "mcCustomers$txtData", "")
        Assert.Contains("<li>Please Enter Data</li>", html)
        html = site.PostBack("Default.aspx", page, "btnSubmit", "Submit", "mcCustomers$txtData", "ALT")
        Assert.Contains("<span id=""lblSelection"">Submitted: ALT</span>", html)

        page = site.Get("TwoBoxes.aspx")
        ' TwoBoxes.aspx sets no validation attribute on its boxes, and with both left empty no
        ' message may appear.
        html = site.PostBack("TwoBoxes.aspx", page, "btnSubmit", "Submit", "first$txtData", "", "second$txtData", "")
        Assert.DoesNotContain("Please Enter Data", html)
    End Sub

    <Fact>
    Public Sub RowClickPostsBackOnlyWithAutoPostBack()
        ' Setting __EVENTTARGET to the link's UniqueID raises its click on the server, as
        ' __doPostBack would in a browser.
        Dim html As String = site.PostBack("Default.aspx", site.Get("Default.aspx"), "__EVENTTARGET", "mcCustomers$dgSearch$ctl02$lkSelect")
        Assert.Contains("<span id=""lblSelection"">Selected: Alan Turing, ALT, Manchester</span>", html)
        ' The Default page's links carry no returning onLostFocus handler, while the TwoBoxes
        ' links return its result from onclick, and an onclick that returns false cancels the
        ' link's default action.
        Assert.DoesNotContain("return onLostFocus", WebUtility.HtmlDecode(html))

        Assert.Contains("onclick=""return onLostFocus('divfirst','')""", WebUtility.HtmlDecode(site.Get("TwoBoxes.aspx")))
    End Sub

    <Fact>
    Public Sub DataSourceMustBeADataSetOrDataTableWithOneKeyColumn()
        Dim box As New MultiColumnComboBox()
        box.DataSource = New ArrayList()
        ' An ArrayList is neither DataSet nor DataTable, so DataBind throws this message.
        Assert.Equal("Only DataSet and DataTable are the allowed for data source property", Assert.Throws(Of Exception)(Sub() box.DataBind()).Message)

        box = New MultiColumnComboBox()
        box.DataSource = New DataTable()
        For Each field As String In {"Name", "Code", "City"}
            Dim column As New Column()
            column.DataField = field
            ' Code and City are both marked as key columns, so DataBind throws the one-key-column
            ' message.
            column.KeyColumn = field <> "Name"
            box.Columns.Add(column)
        Next
        Assert.Equal("Only one key column is allowed", Assert.Throws(Of Exception)(Sub() box.DataBind()).Message)
    End Sub

    <Fact>
    Public Sub CollectionEditorsCreateColumnsAndHiddenControls()
        For Each item As KeyValuePair(Of String, Type) In New Dictionary(Of String, Type) From {{"Columns", GetType(Column)}, {"ControlsToHide", GetType(HiddenControl)}}
            ' The editor a designer takes from the property, asked for a new item as its editing form does.
            Dim editor As Object = TypeDescriptor.GetProperties(GetType(MultiColumnComboBox))(item.Key).GetEditor(GetType(UITypeEditor))
            ' CollectionItemType and CreateInstance are protected members of CollectionEditor, so
            ' they are reached through reflection with NonPublic.
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
            Dim itemType As Type = CType(editor.GetType().GetProperty("CollectionItemType", flags).GetValue(editor, Nothing), Type)
            Assert.Equal(item.Value, itemType)
            Assert.IsType(item.Value, editor.GetType().GetMethod("CreateInstance", flags).Invoke(editor, New Object() {itemType}))
        Next
    End Sub
End Class
