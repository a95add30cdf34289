''' <summary>
''' Window list with an Object-typed Item index, and sinks notified through
''' IPACTwareWindowCollectionEvents on add and remove.
''' </summary>
Public Interface IPACTwareWindowCollection
    ReadOnly Property Count() As Integer
    Function Item(ByVal index As Object) As IPACTwareWindow
    Function AddEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareWindowCollectionEvents) As Boolean
End Interface
