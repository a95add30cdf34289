''' <summary>
''' Error list with Add from a source descriptor and text, Clear and Acknowledge, plus an error
''' count, a default indexed item and a NewErrorPending flag. Sinks are registered and removed in
''' pairs through IPACTwareErrorhandlerEvents.
''' </summary>
Public Interface IPACTwareErrorHandler
    Function AddEventSink(sink As IPACTwareErrorhandlerEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareErrorhandlerEvents) As Boolean
    Sub Acknowledge()
    ReadOnly Property ErrorCount As Integer
    Default ReadOnly Property ErrorItem(id As Object) As IPACTwareErrorDescriptor
    ReadOnly Property NewErrorPending As Boolean
    Sub Add(src As IPACTwareDescriptor, desc As String)
    Sub Clear()
End Interface
