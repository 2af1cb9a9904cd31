' Design-time collection editor that creates a new HiddenControl for each added item and lets only
' one item be selected at a time.
Imports System.ComponentModel.Design

Class ControlsToHideCollectionEditor
    Inherits CollectionEditor
    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    Protected Overrides Function CreateCollectionItemType() As Type
        Return GetType(HiddenControl)
    End Function
    Protected Overrides Function CanSelectMultipleInstances() As Boolean
        Return False
    End Function

End Class
