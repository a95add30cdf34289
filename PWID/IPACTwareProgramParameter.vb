''' <summary>
''' Program parameters read and written as an xmlstream string, with sinks registered and removed
''' through IPACTwareProgramParameterEvents.
''' </summary>
Public Interface IPACTwareProgramParameter
    Function AddEventSink(sink As IPACTwareProgramParameterEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareProgramParameterEvents) As Boolean
    Function GetParameter() As String
    Function SetParameter(xmlstream As String) As Boolean
End Interface
