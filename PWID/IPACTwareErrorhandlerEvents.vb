''' <summary>
''' Sink told of acknowledgement, of each added error by id, and of clearing.
''' </summary>
Public Interface IPACTwareErrorhandlerEvents
    Sub OnAcknowledge()
    Sub OnAdd(id As String)
    Sub OnClear()
End Interface
