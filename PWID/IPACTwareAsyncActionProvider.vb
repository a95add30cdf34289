''' <summary>
''' Starts an action under a refid the caller supplies with an events sink, cancels it by that
''' refid, and exposes a Caption.
''' </summary>
Public Interface IPACTwareAsyncActionProvider
    Function StartAction(refid As String, events As IPACTwareAsyncActionEvents) As Boolean
    Sub CancelAction(refid As String)
    ReadOnly Property Caption As String
End Interface
