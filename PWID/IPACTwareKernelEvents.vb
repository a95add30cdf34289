''' <summary>
''' Selection callbacks for project, clipboard and catalogue nodes, one for each selectable kernel
''' property.
''' </summary>
Public Interface IPACTwareKernelEvents
    Sub OnSelectProjectNode(ByVal node As IPACTwareProjectNode)
    Sub OnSelectClipboardNode(ByVal node As IPACTwareProjectNode)
    Sub OnSelectCatalogueNode(ByVal node As IPACTwareCatalogueNode)
End Interface
