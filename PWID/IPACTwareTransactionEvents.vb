''' <summary>
''' Start and end callbacks matched by invokeid; only the end reports success.
''' </summary>
Public Interface IPACTwareTransactionEvents
    Sub OnTransactionStart(ByVal invokeid As String)
    Sub OnTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)


End Interface
