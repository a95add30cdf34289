''' <summary>
''' Count and Item by Object index over dataset formats.
''' </summary>
Public Interface IPACTwareDatasetFormatCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareDatasetFormat
End Interface
