''' <summary>
''' Read-only node list with Count and an Item index typed As Object.
''' </summary>
Public Interface IPACTwareProjectNodeCollection
    ReadOnly Property Count() As Integer
    Function Item(ByVal index As Object) As IPACTwareProjectNode

End Interface
