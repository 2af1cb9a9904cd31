' An ASP.NET server control that renders a text box with a drop-down button, an optional
' required-field validator, and a hidden, absolutely positioned div holding a DataGrid bound to
' the DataSource. Settings are stored in ViewState. CreateChildControls reads them to build and
' bind the child controls and to wire inline script handlers, and RenderContents lays those
' children out in a two-row table. The client script is embedded as a web resource and registered
' in OnPreRender. The handlers pass it the div id, the text box and grid client ids, a
' hyphen-joined list of controls to hide, and the key column index. Clicking a row that posts back
' reaches dgSearch_ItemCommand, which raises RowSelectionChanged with the texts of that row's
' cells.
Imports System
Imports System.Text
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Design

<Assembly: WebResource("ExtendedWebComboBox.MultiColumnComboBox.js", "text/javascript")>

''' <summary>
''' ParseChildren(True) maps inner markup onto properties such as Columns. INamingContainer scopes
''' child IDs like "txtData" to each instance, so the validator can find its text box by that plain
''' ID.
''' </summary>
<ToolboxDataAttribute("<{0}:MultiColumnComboBox runat=server></{0}:MultiColumnComboBox>"), ParseChildren(True), DefaultProperty("Columns"), ToolboxBitmap(GetType(MultiColumnComboBox), "mccbLogo.gif")> Public Class MultiColumnComboBox
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer


    'event declarations
    Public Event RowSelectionChanged As OnIntellisenseRowSelect

#Region "Designer States"

    <Category("Appearance"), Description("The color to used when mouse move over the combo box list item")> _
    Public Property ItemMouseOverColor() As Color
        Get
            ' When unset, CType(Nothing, Color) yields Color.Empty. For that reason the code that
            ' uses this value reads ViewState directly, so it can tell "unset" apart and apply its
            ' own default.
            Return CType(ViewState("ItemMouseOverColor"), Color)
        End Get
        Set(ByVal Value As Color)
            ViewState("ItemMouseOverColor") = Value
        End Set
    End Property

    <Category("Appearance"), Description("Lines color used in Combobox list items.")> _
    Public Property GridLinesColor() As Color
        Get
            Return CType(ViewState("GridLinesColor"), Color)
        End Get
        Set(ByVal Value As Color)
            ViewState("GridLinesColor") = Value
        End Set
    End Property
   
    <Category("Appearance"), Description("The height of the down arrow button.")> _
    Public Property DownArrowButtonHeight() As Unit
        Get
            ' Unit getters like this one return Unit.Empty when nothing was stored.
            Return CType(ViewState("DownArrowButtonHeight"), Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("DownArrowButtonHeight") = Value
        End Set
    End Property
    <Category("Appearance"), Description("The width of the down arrow button.")> _
    Public Property DownArrowButtonWidth() As Unit
        Get
            Return CType(ViewState("DownArrowButtonWidth"), Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("DownArrowButtonWidth") = Value
        End Set
    End Property


    <Category("Validator"), Description("The tool tip to show on valiadator.")> _
    Public Property ValidatorTooltip() As String
        Get
            Return CStr(ViewState("ValidatorTooltip"))
        End Get
        Set(ByVal Value As String)
            ViewState("ValidatorTooltip") = Value
        End Set
    End Property

    <Category("Validator"), Description("The text of the error message.")> _
    Public Property ValidatorErrorMessage() As String
        Get
            Return CStr(ViewState("ValidatorErrorMessage"))
        End Get
        Set(ByVal Value As String)
            ViewState("ValidatorErrorMessage") = Value
        End Set
    End Property

    <Category("Validator"), Description("The text to be shown for the label.")> _
    Public Property ValidatorText() As String
        Get
            Return CStr(ViewState("ValidatorText"))
        End Get
        Set(ByVal Value As String)
            ViewState("ValidatorText") = Value
        End Set
    End Property

    <Category("Validator"), Description("How the validator is display.")> _
    Public Property ValidatorDisplayStyle() As System.Web.UI.WebControls.ValidatorDisplay
        Get
            ' When unset this reads as ValidatorDisplay.None, the same default CreateChildControls
            ' applies.
            Return CType(ViewState("ValidatorDisplayStyle"), ValidatorDisplay)
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.ValidatorDisplay)
            ViewState("ValidatorDisplayStyle") = Value
        End Set
    End Property
    <Category("Validator"), Description("Whether the validator is enabled or not.")> _
    Public Property ValidatorEnabled() As Boolean
        Get
            ' Reads False when unset. The validator is built only when a True value has been
            ' stored.
            Return CBool(ViewState("ValidatorEnabled"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ValidatorEnabled") = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until the child controls have been created.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property TextBox() As TextBox
        Get
            Return txtData
        End Get
    End Property
    <Browsable(False)> _
    Public Property DataSource() As Object
        Get
            ' Kept in ViewState, so it travels with the page between requests. CreateChildControls
            ' accepts only values that implement IListSource and skips grid binding when this is
            ' Nothing.
            Return ViewState("DataSource")
        End Get
        Set(ByVal Value As Object)
            ViewState("DataSource") = Value
        End Set
    End Property
  
    ''' <summary>
    ''' When False, every grid row gets an onclick that returns onLostFocus's result. When True,
    ''' rows get no onclick from this control.
    ''' </summary>
    <Category("Action")> _
    Public Property AutoPostBack() As Boolean
        Get
            Return CBool(ViewState("AutoPostBack"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AutoPostBack") = Value
        End Set
    End Property

    <Category("Appearance"), Description("The height of the Combo box list")> _
    Public Property ComboBoxListHeight() As Unit
        Get
            ' Left unset, RenderContents uses 200 pixels for the list height; the width below
            ' works the same way.
            Return CType(ViewState("ComboBoxListHeight"), Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("ComboBoxListHeight") = Value
        End Set
    End Property

    <Category("Appearance"), Description("The width of the Combo box list")> _
        Public Property ComboBoxListWidth() As Unit
        Get
            Return CType(ViewState("ComboBoxListWidth"), Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("ComboBoxListWidth") = Value
        End Set
    End Property

    <Category("Appearance"), Description("The width of the text box")> _
    Public Property TextBoxWidth() As Unit
        Get
            Return CType(ViewState("TextBoxWidth"), Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("TextBoxWidth") = Value
        End Set
    End Property
    <Category("CSS"), Description("CSS Class for Validator")> _
    Public Property ValidatorCSS() As String
        Get
            Return CStr(ViewState("ValidatorCSS"))
        End Get
        Set(ByVal Value As String)
            ViewState("ValidatorCSS") = Value
        End Set
    End Property
    <Category("CSS"), Description("CSS Class for Combobox List Header")> _
    Public Property HeaderCSS() As String
        Get
            Return CStr(ViewState("HeaderCSS"))
        End Get
        Set(ByVal Value As String)
            ViewState("HeaderCSS") = Value
        End Set
    End Property
    <Category("CSS"), Description("CSS Class for Combobox List Items")> _
    Public Property ItemsCSS() As String
        Get
            Return CStr(ViewState("ItemsCSS"))
        End Get
        Set(ByVal Value As String)
            ViewState("ItemsCSS") = Value
        End Set
    End Property
    <Category("CSS"), Description("CSS Class for Down arrow button")> _
 Public Property DownArrowButtonCSS() As String
        Get
            Return CStr(ViewState("DownArrowButtonCSS"))
        End Get
        Set(ByVal Value As String)
            ViewState("DownArrowButtonCSS") = Value
        End Set
    End Property
    <Category("CSS"), Description("CSS Class of Textbox")> _
Public Property TextBoxCSS() As String
        Get
            Return CStr(ViewState("TextBoxCSS"))
        End Get
        Set(ByVal Value As String)
            ViewState("TextBoxCSS") = Value
        End Set
    End Property

    <Category("Appearance"), Description("Whether to use horizontal scrolling")> _
   Public Property HorizontalScrolling() As Boolean
        Get
            ' Unset or False gives overflow-x hidden in DivCSS; True gives auto.
            Return CBool(ViewState("HorizontalScrolling"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("HorizontalScrolling") = Value
        End Set
    End Property
    <Category("Appearance"), Description("Whether to use vertical scrolling")> _
    Public Property VerticalScrolling() As Boolean
        Get
            Return CBool(ViewState("VerticalScrolling"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("VerticalScrolling") = Value
        End Set
    End Property
    ''' <summary>
    ''' Held in a field, not ViewState, so it is filled from markup or code on each request. Every
    ''' item must be a HiddenControl, because GetCtrlsToHideIds casts each one.
    ''' </summary>
    Private ctrlsToHide As ArrayList
    <EditorAttribute(GetType(ControlsToHideCollectionEditor), GetType(UITypeEditor)), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), PersistenceMode(PersistenceMode.InnerDefaultProperty), Category("Hide")> Public ReadOnly Property ControlsToHide() As ArrayList
        Get
            If ctrlsToHide Is Nothing Then
                ctrlsToHide = New ArrayList()
            End If
            Return ctrlsToHide
        End Get
        ' the set routine is implicitly defined by the Add, Remove, and Clear methods of the collection
    End Property

    ''' <summary>
    ''' Every item must be a Column, and at most one may have KeyColumn set, otherwise
    ''' CreateChildControls throws.
    ''' </summary>
    Private cols As ArrayList
    <EditorAttribute(GetType(ColumnCollectionEditor), GetType(UITypeEditor)), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), PersistenceMode(PersistenceMode.InnerDefaultProperty), Category("Columns")> Public ReadOnly Property Columns() As ArrayList
        Get
            If cols Is Nothing Then
                cols = New ArrayList()
            End If
            Return cols
        End Get
        ' the set routine is implicitly defined by the Add, Remove, and Clear methods of the collection
    End Property
#End Region
#Region "Grid"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses attach whenever CreateChildControls assigns a new
    ''' grid.
    ''' </summary>
    Protected WithEvents dgSearch As DataGrid
#End Region
#Region "Controls"
    Private txtData As TextBox
    Private btnDownArrow As HtmlInputButton
    Private rfData As RequiredFieldValidator
#End Region
#Region "Properties"
    ''' <summary>
    ''' Built from ClientID, so each instance gets its own div. Both the rendered div and every
    ''' script call use this same value.
    ''' </summary>
    Private ReadOnly Property DivId() As String
        Get
            Return "div" & Me.ClientID
        End Get
    End Property
    Private ReadOnly Property DivCSS() As String
        Get
            Dim div_css As StringBuilder = New StringBuilder
            div_css.Append("BORDER-RIGHT: black 1px solid;")
            div_css.Append("BORDER-TOP: black 1px solid;")
            div_css.Append("BORDER-BOTTOM: black 1px solid;")
            div_css.Append("BORDER-LEFT: black 1px solid;")
            Dim overflow_x As String
            ' Example: HorizontalScrolling never set gives "overflow-x:hidden;", while True gives
            ' "overflow-x:auto;".
            If ViewState("HorizontalScrolling") Is Nothing Or Not ViewState("HorizontalScrolling") Then
                overflow_x = "hidden"
            Else
                overflow_x = "auto"
            End If
            Dim overflow_y As String
            If ViewState("VerticalScrolling") Is Nothing Or Not ViewState("VerticalScrolling") Then
                overflow_y = "hidden"
            Else
                overflow_y = "auto"
            End If
            div_css.AppendFormat("overflow-x:{0};", overflow_x)
            div_css.AppendFormat("overflow-y:{0};", overflow_y)
            Return div_css.ToString
        End Get
    End Property
#End Region
#Region "Page methods"

    Overloads Overrides ReadOnly Property Controls() As ControlCollection
        Get
            ' Any access to Controls first builds the children, so callers never see an empty
            ' collection before CreateChildControls has run.
            Me.EnsureChildControls()
            Return MyBase.Controls
        End Get

    End Property
    Public Overloads Overrides Sub DataBind()
        ' Raises DataBinding, then rebuilds every child, because the grid is bound inside
        ' CreateChildControls rather than through the base DataBind.
        MyBase.OnDataBinding(EventArgs.Empty)
        Controls.Clear()
        CreateChildControls()

    End Sub
    ''' <summary>
    ''' Every page that holds the control loads its client script.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        Page.ClientScript.RegisterClientScriptResource(GetType(MultiColumnComboBox), "ExtendedWebComboBox.MultiColumnComboBox.js")
    End Sub
#Region "Create Child Controls"
    ''' <summary>
    ''' Builds the text box, button, optional validator and grid from ViewState. It adds template
    ''' columns and binds the data source, then writes the inline handlers that pass client ids to
    ''' the script.
    ''' </summary>
    Protected Overloads Overrides Sub CreateChildControls()
        Dim keyColumnCount As Integer
        ' Ends as the zero-based position of the key column. For columns Name, Id (key), City it
        ' counts Name to 0 and Id to 1, then stops. With no key column it ends at the last index,
        ' and with no data source it stays -1.
        Dim keyColumnIndex As Integer = -1
        Dim KeyFound As Boolean = False
        Dim list As Object = DataSource
        ' Clearing first keeps a rebuild called from DataBind from adding a second set of
        ' children.
        Controls.Clear()
        txtData = New TextBox
        With txtData
            .ID = "txtData"
            ' Testing ViewState instead of the property leaves the TextBox defaults in place when
            ' nothing was set.
            If Not (ViewState("TextBoxWidth") Is Nothing) Then
                .Width = CType(ViewState("TextBoxWidth"), Unit)
            End If
            If ViewState("TextBoxCSS") IsNot Nothing Then
                .CssClass = CStr(ViewState("TextBoxCSS"))
            End If
        End With
        btnDownArrow = New HtmlInputButton
        With btnDownArrow
            .ID = "btnDownArrow"
            If ViewState("DownArrowButtonWidth") IsNot Nothing Then
                .Style("Width") = ViewState("DownArrowButtonWidth").ToString
            End If
            If ViewState("DownArrowButtonHeight") IsNot Nothing Then
                .Style("height") = ViewState("DownArrowButtonHeight").ToString
            End If
            If ViewState("DownArrowButtonCSS") IsNot Nothing Then
                .Attributes("class") = CStr(ViewState("DownArrowButtonCSS"))
            End If
        End With
       
        If Not ViewState("ValidatorEnabled") Is Nothing Then
            ' The same two-step test guards Controls.Add and RenderContents, which rely on rfData
            ' existing exactly when this branch ran.
            If ViewState("ValidatorEnabled") = True Then
                rfData = New RequiredFieldValidator()
                With rfData
                    ' A plain ID is enough here because the validator and the text box share this
                    ' control as their naming container.
                    .ControlToValidate = Me.txtData.ID
                    If ViewState("ValidatorErrorMessage") Is Nothing Then
                        .ErrorMessage = "Please Enter Data"
                    Else
                        .ErrorMessage = ViewState("ValidatorErrorMessage")
                    End If
                    If ViewState("ValidatorText") Is Nothing Then
                        .Text = "*"
                    Else
                        .Text = ViewState("ValidatorText")
                    End If
                    If Not ViewState("ValidatorDisplayStyle") Is Nothing Then
                        .Display = CType(ViewState("ValidatorDisplayStyle"), ValidatorDisplay)
                    Else
                        .Display = ValidatorDisplay.None
                    End If
                    If ViewState("ValidatorCSS") IsNot Nothing Then
                        .CssClass = CStr(ViewState("ValidatorCSS"))
                    End If
                    If ViewState("ValidatorTooltip") IsNot Nothing Then
                        .ToolTip = CStr(ViewState("ValidatorTooltip"))
                    End If
                End With
            End If
        End If

        dgSearch = New DataGrid()
        With dgSearch
            .ID = "dgSearch"
            .BorderWidth = New Unit(1)
            .Width = New Unit("100%")
            If Not (ViewState("HeaderCSS") Is Nothing) Then
                .HeaderStyle.CssClass = CStr(ViewState("HeaderCSS"))
            End If
            If Not (ViewState("ItemsCSS") Is Nothing) Then
                .ItemStyle.CssClass = CStr(ViewState("ItemsCSS"))
            End If
            ' Unset gives black borders, not Color.Empty.
            If Not (ViewState("GridLinesColor") Is Nothing) Then
                .BorderColor = CType(ViewState("GridLinesColor"), Color)
            Else
                .BorderColor = Color.Black
            End If
        End With
       
        ' The text box joins the tree before the grid is bound, so the ClientID that
        ' dgSearch_ItemDataBound reads is the one it renders with.
        Controls.Add(txtData)
        'Databind the inner datagrid with the data source
        If Not (list Is Nothing) Then
            ' DataSet and DataTable satisfy this; any other value that does not implement
            ' IListSource throws before any column is added.
            If Not (TypeOf (list) Is IListSource) Then
                Throw New Exception("Only DataSet and DataTable are the allowed for data source property")
            End If
            Dim columnIterator As IEnumerator = Columns.GetEnumerator

            While columnIterator.MoveNext
                ' A key column is accepted only while none has been counted, so a second key
                ' column anywhere in the list throws.
                If (keyColumnCount > 0 AndAlso CType(columnIterator.Current, Column).KeyColumn) Then
                    Throw New Exception("Only one key column is allowed")
                Else
                    If Not (KeyFound) Then
                        keyColumnIndex = keyColumnIndex + 1
                    End If
                    Dim c As Column = CType(columnIterator.Current, Column)
                    Dim template As TemplateColumn
                    If Not c.KeyColumn Then
                        ' Non-key columns pass a link id of "lk" plus the data field; the key
                        ' column uses the constructor without one.
                        Dim link_id As String = "lk" & c.DataField
                        template = New TemplateColumn()
                        template.ItemTemplate = New SearchGridTemplateColumn(ListItemType.Item, c.DataField, link_id)
                        template.HeaderText = c.HeaderText
                        ' Width is applied only when ColumnWidth renders as non-empty text, so
                        ' unset widths leave the header unsized.
                        If c.ColumnWidth.ToString.Length > 0 Then
                            template.HeaderStyle.Width = c.ColumnWidth
                        End If
                        dgSearch.Columns.Add(template)
                    Else
                        template = New TemplateColumn()
                        template.ItemTemplate = New SearchGridTemplateColumn(ListItemType.Item, c.DataField)
                        template.HeaderText = c.HeaderText
                        If c.ColumnWidth.ToString.Length > 0 Then
                            template.HeaderStyle.Width = c.ColumnWidth
                        End If
                        dgSearch.Columns.Add(template)
                        keyColumnCount = keyColumnCount + 1
                        KeyFound = True
                    End If
                End If
            End While
            ' Only the template columns built above appear, not one per data field.
            dgSearch.AutoGenerateColumns = False
            dgSearch.DataSource = list

            dgSearch.DataBind()
        End If
        Controls.Add(btnDownArrow)
        If Not ViewState("ValidatorEnabled") Is Nothing Then
            If ViewState("ValidatorEnabled") = True Then
                Controls.Add(rfData)
            End If
        End If

        ' The grid joins the tree before the handler strings below read its ClientID, so the ids
        ' passed to the script match the rendered ones.
        Controls.Add(dgSearch)
        Dim hidden_ctrlIds As String
        ' With no ControlsToHide this stays Nothing, which formats as empty text, for example
        ' onDownArrowBtnClick('divX','').
        If Not ctrlsToHide Is Nothing Then
            hidden_ctrlIds = GetCtrlsToHideIds()
        End If
        btnDownArrow.Attributes("onclick") = String.Format("onDownArrowBtnClick('{0}','{1}');", DivId, hidden_ctrlIds)
        ' keyColumnIndex goes unquoted as a number, so -1 reaches the script when no data source
        ' was bound.
        txtData.Attributes("onkeyup") = "showIntellisense('" & DivId & "','" & txtData.ClientID & "','" & Me.dgSearch.ClientID & "','" & hidden_ctrlIds & "'," & keyColumnIndex & ")"

        ' Losing focus hides the list div directly, without calling the client script.
        txtData.Attributes("onblur") = "document.getElementById('" & DivId & "').style.display='none'"


    End Sub
#End Region
#Region "Render"
    ''' <summary>
    ''' The table that RenderContents writes is the control's only tag, so its id, class and style
    ''' are written once.
    ''' </summary>
    Public Overrides Sub RenderBeginTag(ByVal writer As HtmlTextWriter)
    End Sub
    Public Overrides Sub RenderEndTag(ByVal writer As HtmlTextWriter)
    End Sub
    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        ' Writes this control's id, class and style onto the table, since RenderBeginTag writes no
        ' tag of its own.
        AddAttributesToRender(writer)
        writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
        writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
        ' Leaving the whole table calls onLostFocus with the same arguments that row clicks use.
        writer.AddAttribute("onmouseleave", String.Format("onLostFocus('{0}','{1}');", DivId, GetCtrlsToHideIds))
        writer.RenderBeginTag(HtmlTextWriterTag.Table)
        writer.RenderBeginTag(HtmlTextWriterTag.Tr)
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        txtData.RenderControl(writer)
        btnDownArrow.RenderControl(writer)
        ' Mirrors the test in CreateChildControls; rfData is Nothing when that test failed.
        If Not ViewState("ValidatorEnabled") Is Nothing Then
            If ViewState("ValidatorEnabled") = True Then
                writer.Write("&nbsp;")
                rfData.RenderControl(writer)
            End If
        End If
        writer.RenderEndTag()
        writer.RenderEndTag()

        ' Client side

        writer.RenderBeginTag(HtmlTextWriterTag.Tr)
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        Dim width, height As Unit
        ' Example: nothing set gives New Unit(200), which renders as "200px".
        If ViewState("ComboBoxListWidth") Is Nothing Then
            width = New Unit(200)
        Else
            width = CType(ViewState("ComboBoxListWidth"), Unit)
        End If
        If ViewState("ComboBoxListHeight") Is Nothing Then
            height = New Unit(200)
        Else
            height = CType(ViewState("ComboBoxListHeight"), Unit)
        End If
        
        ' The div starts with display:none. The script and the text box's onblur find it by DivId
        ' to show or hide it.
        writer.Write("<div style='Z-INDEX:100;BACKGROUND:White;POSITION: absolute;display:none;width:" & width.ToString & ";height:" & height.ToString & ";" & DivCSS & "' id=" & DivId & ">")

        dgSearch.RenderControl(writer)
        writer.Write("</div>")

        writer.RenderEndTag()
        writer.RenderEndTag()
        ' This third end tag closes the table; the two before it close the second row's cell and
        ' row.
        writer.RenderEndTag()
    End Sub
#End Region
#End Region
#Region "Grid Events"
    Private Sub dgSearch_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSearch.ItemDataBound
        ' Header and footer rows are skipped; every other item type, alternating rows included,
        ' gets the hover and click handlers.
        If Not e.Item.ItemType = ListItemType.Header And Not e.Item.ItemType = ListItemType.Footer Then
            Dim item_mouse_over_color As Color
            If ViewState("ItemMouseOverColor") Is Nothing Then
                item_mouse_over_color = Color.LightYellow
            Else
                item_mouse_over_color = CType(ViewState("ItemMouseOverColor"), Color)
            End If
            e.Item.Attributes.Add("onmouseover", "this.style.backgroundColor='" & System.Drawing.ColorTranslator.ToHtml(item_mouse_over_color) & "'")
            ' Each handled row must contain a LinkButton with ID lkSelect, or reading its Text
            ' fails. Its text is escaped before it goes into the quoted script argument.
            e.Item.Attributes.Add("onmousemove", "setData('" & Me.txtData.ClientID & "','" & JsStringContent(CType(e.Item.FindControl("lkSelect"), LinkButton).Text) & "')")
            ' Restores the row's bgColor attribute when the mouse leaves.
            e.Item.Attributes.Add("onmouseout", "this.style.backgroundColor=this.bgColor")
            e.Item.Style("cursor") = "hand"
            If Not AutoPostBack Then
                e.Item.Attributes("onclick") = "return onLostFocus('" & DivId & "','" & GetCtrlsToHideIds() & "')"
            End If
        End If

    End Sub

   
#End Region
#Region "Helpers"
    Public Delegate Sub OnIntellisenseRowSelect(ByVal sender As LinkButton, ByVal args As SelectedRowEventArgs)
    'the event name is "RowSelectionChanged"

    Private Sub dgSearch_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgSearch.ItemCommand
        'Get the value from grid
        Dim SelectedRecord As New ArrayList
        ' Runs on a postback raised by a command inside a grid row.
        Dim lkSelect As LinkButton = CType(e.Item.FindControl("lkSelect"), LinkButton)
        Dim grid_cell_count As Integer = dgSearch.Columns.Count
        Dim i As Integer
        ' Every cell's first control must be a LinkButton. Example: three columns give a list of
        ' three texts in column order.
        For i = 0 To grid_cell_count - 1
            SelectedRecord.Add(CType(e.Item.Cells(i).Controls(0), LinkButton).Text)
        Next

        'Raising the row selected event
        RaiseEvent RowSelectionChanged(lkSelect, New SelectedRowEventArgs(SelectedRecord))
    End Sub

    Private Shared Function JsStringContent(ByVal value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Dim sb As StringBuilder = New StringBuilder(value.Length)
        Dim ch As Char
        For Each ch In value
            Select Case ch
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Tab
                    sb.Append("\t")
                Case "<"c, ">"c, "&"c
                    sb.Append("\u" & AscW(ch).ToString("x4"))
                Case Else
                    If AscW(ch) < 32 OrElse AscW(ch) = &H2028 OrElse AscW(ch) = &H2029 Then
                        sb.Append("\u" & AscW(ch).ToString("x4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Joins the ControlId of each entry with hyphens, so "a", "b", "c" gives "a-b-c". It returns
    ''' Nothing when the list is missing or empty.
    ''' </summary>
    Public Function GetCtrlsToHideIds() As String
        If Not ctrlsToHide Is Nothing AndAlso ctrlsToHide.Count > 0 Then
            Dim iterator As IEnumerator = ctrlsToHide.GetEnumerator
            iterator.MoveNext()
            Dim hidden_ctrlIds As String = CType(iterator.Current, HiddenControl).ControlId
            While iterator.MoveNext
                hidden_ctrlIds = hidden_ctrlIds & "-" & CType(iterator.Current, HiddenControl).ControlId
            End While
            Return hidden_ctrlIds
        End If
        Return Nothing
    End Function

#End Region


End Class
