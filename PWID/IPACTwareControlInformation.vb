''' <summary>
''' Maps a user-interface type plus a typinfo string to a ProgId string.
''' </summary>
Public Interface IPACTwareControlInformation
    Function GetUserInterfaceProgId(typ As PACTwareEnumUserinterfaceType, typinfo As String) As String
End Interface
