''' <summary>
''' Same lookup as IPACTwareControlInformation, also returning a window display type through a ByRef
''' argument.
''' </summary>
Public Interface IPACTwareControlInformation1
    Function GetUserInterfaceProgId(typ As PACTwareEnumUserinterfaceType, typinfo As String, ByRef windowdisplaytyp As PACTwareEnumWindowDisplayTyp) As String
End Interface
