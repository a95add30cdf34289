''' <summary>
''' Count and Item by Object index over plant nodes, the type that Children returns.
''' </summary>
Public Interface IPACTwarePlantNodeCollection3
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwarePlantNode3
End Interface
