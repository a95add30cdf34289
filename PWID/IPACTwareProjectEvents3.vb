''' <summary>
''' Same members as IPACTwareProjectEvents, but add, remove, connect, disconnect and move also
''' report success.
''' </summary>
Public Interface IPACTwareProjectEvents3
    '-------------------------
    Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean
    ''' <summary>
    ''' Unlike AddProjectNodeValid, this also receives an id, and the shared refid lets a sink match
    ''' this call to the earlier validity query.
    ''' </summary>
    Sub OnAddProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean)
    Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean
    Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean)
    Sub OnConnectNode(ByVal id As String, ByVal success As Boolean)
    Sub OnDisconnectNode(ByVal id As String, ByVal success As Boolean)
    Function DisconnectNodeValid(ByVal id As String) As Boolean
    Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean)
    Sub OnUploadNode(ByVal id As String, ByVal success As Boolean)
    Sub OnProjectNameChanged(ByVal name As String)
    ''' <summary>
    ''' The flag itself is reported, so a sink should set its state from the argument rather than
    ''' toggle it.
    ''' </summary>
    Sub OnChanged(ByVal changed As Boolean)
    Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean)
    ''' <summary>
    ''' Both the new and the old parent ids arrive, so a sink can update each parent without
    ''' tracking the tree itself.
    ''' </summary>
    Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String, ByVal success As Boolean)

End Interface
