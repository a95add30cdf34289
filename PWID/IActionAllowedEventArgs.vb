''' <summary>
''' Args with a read-only Source descriptor, while Allowed and Handled stay writable for handlers.
''' </summary>
Public Interface IActionAllowedEventArgs
    ReadOnly Property Source As IPACTwareDescriptor
    Property Allowed As Boolean
    Property Handled As Boolean
End Interface
