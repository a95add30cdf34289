''' <summary>
''' Add and remove notices that carry the Object-typed index.
''' </summary>
Public Interface IPACTwareWindowCollectionEvents
    '-------------------------------------------------
    Sub OnAdd(ByVal index As Object)
    Sub OnRemove(ByVal index As Object)

End Interface
