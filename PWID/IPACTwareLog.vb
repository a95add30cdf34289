''' <summary>
''' Log of typed entries added from a source descriptor with text; entries are read by count and
''' default index, and sinks hear adds and clears.
''' </summary>
Public Interface IPACTwareLog
    Function AddEventSink(sink As IPACTwareLogEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareLogEvents) As Boolean
    ReadOnly Property LogCount As Integer
    Default ReadOnly Property LogItem(id As Object) As IPACTwareLogDescriptor
    Sub Add(src As IPACTwareDescriptor, typ As PACTwareEnumLogTyp, desc As String)
    Sub Clear()
End Interface
