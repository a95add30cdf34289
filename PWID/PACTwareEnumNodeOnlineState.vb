''' <summary>
''' Online states 0 to 3; the default value is ID_OSTATE_UNKNOWN.
''' </summary>
Public Enum PACTwareEnumNodeOnlineState
    ID_OSTATE_UNKNOWN
    ID_OSTATE_NOCONNECTION
    ID_OSTATE_CONNECTEDOFFLINE
    ID_OSTATE_CONNECTEDONLINE
End Enum
