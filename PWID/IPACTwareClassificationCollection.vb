''' <summary>
''' Count and Item by Object index over classification entries.
''' </summary>
Public Interface IPACTwareClassificationCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareClassification
End Interface
