''' <summary>
''' Sink told of visibility changes and other changes, each naming the node through a descriptor.
''' </summary>
Public Interface IPACTwareCatalogueNodeEvents
    Sub OnVisible(descriptor As IPACTwareDescriptor, flag As Boolean)
    Sub OnChange(descriptor As IPACTwareDescriptor)
End Interface
