''' <summary>
''' Count and Item by Object index over devices; IPACTwareKernelInt.DeviceObjects returns this type.
''' </summary>
Public Interface IPACTwareDeviceCollection
    ReadOnly Property Count As Integer
    Function Item(index As Object) As IPACTwareDevice
End Interface
