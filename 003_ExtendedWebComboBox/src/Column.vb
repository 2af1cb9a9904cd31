' Describes one grid column: its header caption, width, the data field it shows, and whether it is
' the key column. Each property notifies its parent when changed in a designer. The expandable
' converter lets the property grid show a Column as a nested list of these properties.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.WebControls
<TypeConverter(GetType(ExpandableObjectConverter))> _
Public Class Column
    Private colHeaderText As String
    Private colWidth As Unit
    Private colDataField As String
    Private isKeyColumn As Boolean
    <NotifyParentProperty(True), Category("Appearance")> _
    Public Property HeaderText() As String
        Get
            Return colHeaderText
        End Get
        Set(ByVal Value As String)
            colHeaderText = Value
        End Set
    End Property

    <NotifyParentProperty(True), DefaultValue(""), Category("Appearance")> _
    Public Property ColumnWidth() As Unit
        Get
            Return colWidth
        End Get
        Set(ByVal Value As Unit)
            colWidth = Value
        End Set
    End Property
    <NotifyParentProperty(True), Category("Data")> _
    Public Property DataField() As String
        Get
            Return colDataField
        End Get
        Set(ByVal Value As String)
            colDataField = Value
        End Set
    End Property
    <NotifyParentProperty(True), Category("Data")> _
    Public Property KeyColumn() As Boolean
        Get
            Return isKeyColumn
        End Get
        Set(ByVal Value As Boolean)
            isKeyColumn = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the header text, so designer lists and collection editors label each column by its
    ''' caption. It is Nothing until HeaderText is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return colHeaderText
    End Function
End Class
