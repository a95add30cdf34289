''' <summary>
''' Message box answers 1 to 7; ID_MSGRC_DEFAULT is 0, the enum's default value.
''' </summary>
Public Enum PACTwareEnumMessageReturn
    ID_MSGRC_OK = 1
    ID_MSGRC_CANCEL = 2
    ID_MSGRC_ABORT = 3
    ID_MSGRC_RETRY = 4
    ID_MSGRC_IGNORE = 5
    ID_MSGRC_YES = 6
    ID_MSGRC_NO = 7
    ID_MSGRC_DEFAULT = 0
End Enum
