''' <summary>
''' Callback contract for project listeners. The Boolean ...Valid functions return a sink's answer
''' about an add, remove or disconnect, and the On... subs report events, with success flags for
''' download, upload and save. OnMoveProjectNode carries both the new and the old parent id.
''' </summary>
Public Interface IPACTwareProjectEvents
    '-------------------------
    Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean
    Sub OnAddProjectNode(ByVal refid As String, ByVal id As String)
    Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean
    Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String)
    Sub OnConnectNode(ByVal id As String)
    Sub OnDisconnectNode(ByVal id As String)
    Function DisconnectNodeValid(ByVal id As String) As Boolean
    Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean)
    Sub OnUploadNode(ByVal id As String, ByVal success As Boolean)
    Sub OnProjectNameChanged(ByVal name As String)
    Sub OnChanged(ByVal changed As Boolean)
    Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean)
    Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String)

End Interface
