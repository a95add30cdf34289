''' <summary>
''' Same four callbacks as IPACTwareDeviceEvents, each with a trailing success flag so failures can
''' be told from completed operations. OnCreateNode also gains the parent node.
''' </summary>
Public Interface IPACTwareDeviceEvents2
    Sub OnGetCatalogueNodes(nodes As IPACTwareCatalogueNodeCollection, success As Boolean)
    Sub OnCreateNode(parent As IPACTwareProjectNode, node As IPACTwareProjectNode, success As Boolean)
    Sub OnDeleteNode(node As IPACTwareProjectNode, success As Boolean)
    Sub OnMoveNode(node As IPACTwareProjectNode, newparentnode As IPACTwareProjectNode, oldparentnode As IPACTwareProjectNode, success As Boolean)

End Interface
