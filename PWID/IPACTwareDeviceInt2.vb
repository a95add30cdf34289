''' <summary>
''' Clipboard blob overload that adds a rootnode flag to the parent and data arguments.
''' </summary>
Public Interface IPACTwareDeviceInt2
    Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String, ByVal rootnode As Boolean) As String
End Interface
