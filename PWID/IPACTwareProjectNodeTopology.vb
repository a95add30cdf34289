''' <summary>
''' Child checks and notices; the add check receives a catalogue node, while OnAddChild receives a
''' project node.
''' </summary>
Public Interface IPACTwareProjectNodeTopology

    Function AddChildValid(ByVal node As IPACTwareCatalogueNode) As Boolean
    Sub OnAddChild(ByVal node As IPACTwareProjectNode)
    Function RemoveChildValid(ByVal node As IPACTwareProjectNode) As Boolean
    Sub OnRemoveChild(ByVal node As IPACTwareProjectNode)

End Interface
