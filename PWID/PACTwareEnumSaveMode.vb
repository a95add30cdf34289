''' <summary>
''' Save modes 0 to 2; an unset value reads as ID_SAVE_YES.
''' </summary>
Public Enum PACTwareEnumSaveMode
    ID_SAVE_YES
    ID_SAVE_NO
    ID_SAVE_ASK
End Enum
