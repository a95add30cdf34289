''' <summary>
''' Count and Item by Object index over documents.
''' </summary>
Public Interface IPACTwareDocumentCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareDocument
End Interface
