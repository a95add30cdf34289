''' <summary>
''' Adds an Add overload with a destination descriptor, a LogActive flag, and IPACTwareLogEvents3
''' sinks whose callback carries a logactive flag.
''' </summary>
Public Interface IPACTwareLog3
    Function AddEventSink3(sink As IPACTwareLogEvents3) As Boolean
    Function RemoveEventSink3(sink As IPACTwareLogEvents3) As Boolean
    Sub Add(src As IPACTwareDescriptor, dest As IPACTwareDescriptor, typ As PACTwareEnumLogTyp, desc As String)
    ReadOnly Property LogActive As Boolean
End Interface
