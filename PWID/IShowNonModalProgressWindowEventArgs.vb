''' <summary>
''' Allowed-event args for a non-modal progress window, adding its title.
''' </summary>
Public Interface IShowNonModalProgressWindowEventArgs
    Inherits IActionAllowedEventArgs
    ReadOnly Property Title As String
End Interface
