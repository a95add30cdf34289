''' <summary>
''' Callbacks for catalogue retrieval and for node create, delete and move; the move callback gets
''' both the new and the old parent.
''' </summary>
Public Interface IPACTwareDeviceEvents
    Sub OnGetCatalogueNodes(nodes As IPACTwareCatalogueNodeCollection)
    Sub OnCreateNode(node As IPACTwareProjectNode)
    Sub OnDeleteNode(node As IPACTwareProjectNode)
    Sub OnMoveNode(node As IPACTwareProjectNode, newparentnode As IPACTwareProjectNode, oldparentnode As IPACTwareProjectNode)
End Interface
