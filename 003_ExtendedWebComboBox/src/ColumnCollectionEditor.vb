' Design-time collection editor that creates a new Column for each added item and lets only one
' item be selected at a time.
Imports System.ComponentModel.Design

Class ColumnCollectionEditor
    Inherits CollectionEditor
    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    Protected Overrides Function CreateCollectionItemType() As Type
        Return GetType(Column)
    End Function
    Protected Overrides Function CanSelectMultipleInstances() As Boolean
        Return False
    End Function

End Class
