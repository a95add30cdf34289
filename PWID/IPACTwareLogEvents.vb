''' <summary>
''' Sink told of each added log entry by id and of clearing.
''' </summary>
Public Interface IPACTwareLogEvents
    Sub OnAdd(id As String)
    Sub OnClear()
End Interface
