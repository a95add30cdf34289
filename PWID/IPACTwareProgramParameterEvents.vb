''' <summary>
''' Sink that can validate an xmlstream through a Boolean and is told of set parameters.
''' </summary>
Public Interface IPACTwareProgramParameterEvents
    Sub OnSetParameter(xmlstream As String)
    Function SetParameterValid(xmlstream As String) As Boolean
End Interface
