''' <summary>
''' Node functions numbered 0 to 6, queried through IPACTwareProjectNodeInt.FunctionAvailable.
''' </summary>
Public Enum PACTwareEnumNodeFunction
    ID_READDEVICEDATA
    ID_WRITEDEVICEDATA
    ID_CONNECT
    ID_DISCONNECT
    ID_ADDCHILDS
    ID_REMOVECHILDS
    ID_PROPERTY_WINDOW
End Enum
