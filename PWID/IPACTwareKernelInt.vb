''' <summary>
''' Internal kernel: Initialise with the UI kernel, the device collection, saving the catalogue,
''' Terminate, and a write-only Language.
''' </summary>
Public Interface IPACTwareKernelInt
    Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean
    Function DeviceObjects() As IPACTwareDeviceCollection
    Function SaveDeviceCatalogue() As Boolean
    Sub Terminate()
    WriteOnly Property Language() As Integer
End Interface
