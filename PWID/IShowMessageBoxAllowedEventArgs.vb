''' <summary>
''' Message box request details; MessageReturn is writable, unlike Message, Title and Typ.
''' </summary>
Public Interface IShowMessageBoxAllowedEventArgs
    Inherits IActionAllowedEventArgs

    ReadOnly Property Message As String
    ReadOnly Property Title As String
    ReadOnly Property Typ As PACTwareEnumMessageTypes

    Property MessageReturn As PACTwareEnumMessageReturn
End Interface
