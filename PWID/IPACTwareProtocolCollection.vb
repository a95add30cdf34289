''' <summary>
''' Read-only protocol list with Count and an Object-typed Item index.
''' </summary>
Public Interface IPACTwareProtocolCollection
    ReadOnly Property Count() As Integer
    Function Item(ByVal index As Object) As IPACTwareProtocol
End Interface
