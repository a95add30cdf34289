''' <summary>
''' Second registration pair for IPACTwareDeviceEvents2 sinks, whose callbacks add success flags.
''' </summary>
Public Interface IPACTwareDevice2
    Function AddEventSink(sink As IPACTwareDeviceEvents2) As Boolean
    Function RemoveEventSink(sink As IPACTwareDeviceEvents2) As Boolean
End Interface
