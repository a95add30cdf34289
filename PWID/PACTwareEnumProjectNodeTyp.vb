''' <summary>
''' Node types: ID_DEVICE is 0, the default, and ID_CHANNEL is 1.
''' </summary>
Public Enum PACTwareEnumProjectNodeTyp
    ID_DEVICE
    ID_CHANNEL
End Enum
