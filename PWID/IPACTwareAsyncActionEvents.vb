''' <summary>
''' Progress sink for asynchronous actions, giving text messages and a final success flag, both
''' keyed by refid.
''' </summary>
Public Interface IPACTwareAsyncActionEvents
    Sub OnMessage(refid As String, message As String)
    Sub OnEndAction(refid As String, success As Boolean)
End Interface
