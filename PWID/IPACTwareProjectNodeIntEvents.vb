''' <summary>
''' Callbacks mirroring the IPACTwareProjectNodeInt actions by node id; OnTerminateApplication is
''' keyed by refid, as TerminateApplication is.
''' </summary>
Public Interface IPACTwareProjectNodeIntEvents

    '-----------------------------------------------
    Sub OnConnect(ByVal nodeid As String)
    Sub OnDisConnect(ByVal nodeid As String)
    Sub OnDownload(ByVal nodeid As String)
    Sub OnUpload(ByVal nodeid As String)
    Sub OnStartProjectDownload(ByVal nodeid As String)
    Sub OnEndProjectDownload(ByVal nodeid As String)
    Sub OnTerminateApplication(ByVal refid As String)

End Interface
