''' <summary>
''' Allowed-event args for window requests, adding the user-interface type and info.
''' </summary>
Public Interface IShowWindowAllowedEventArgs
    Inherits IActionAllowedEventArgs
    ReadOnly Property UiTyp As PACTwareEnumUserinterfaceType
    ReadOnly Property TypInfo As String
End Interface
