''' <summary>
''' Device change states 0 to 2; zero, the default value, is ID_DSTATE_UNKNOWN.
''' </summary>
Public Enum PACTwareEnumDeviceChangeState
    ID_DSTATE_UNKNOWN
    ID_DSTATE_UNCHANGED
    ID_DSTATE_CHANGED
End Enum
