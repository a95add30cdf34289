''' <summary>
''' UI control that Initialise sets up with an events sink, the source descriptor, an interface type
''' and a typinfo string.
''' </summary>
Public Interface IPACTwareControl
    Function Initialise(eventsink As IPACTwareControlEvents, srcobj As IPACTwareDescriptor, typ As PACTwareEnumUserinterfaceType, typinfo As String) As Boolean
    Function Unload() As Boolean
    Property Language As Integer
End Interface
