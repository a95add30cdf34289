''' <summary>
''' Outcomes 0 to 2; an unset value reads as ID_OK, not as a failure.
''' </summary>
Public Enum PACTwareEnumSuccess
    ID_OK
    ID_FAILED
    ID_USERABORT
End Enum
