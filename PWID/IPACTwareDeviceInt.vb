''' <summary>
''' Internal device side: Initialise with the kernel and Terminate, plus builders that make project
''' nodes and catalogue nodes from string blobs. The clipboard builder returns a String, while the
''' plain node builder returns a Boolean.
''' </summary>
Public Interface IPACTwareDeviceInt
    Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean
    Sub Terminate()
    Function CreateNodeFromBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As Boolean
    Function CreateCatalogueNodeFromBlob(ByVal data As String) As IPACTwareCatalogueNode
    Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As String
End Interface
