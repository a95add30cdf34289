''' <summary>
''' One device variant with a name, info text and an order code.
''' </summary>
Public Interface IPACTwareDeviceVariant
    ReadOnly Property Name As String
    ReadOnly Property Info As String
    ReadOnly Property OrderCode As String
End Interface
