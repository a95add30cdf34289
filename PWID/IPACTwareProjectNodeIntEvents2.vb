''' <summary>
''' Same callbacks as IPACTwareProjectNodeIntEvents with a success flag added. It does not inherit
''' that interface, and IPACTwareProjectNodeInt.AddEventSink is typed for the older interface only.
''' </summary>
Public Interface IPACTwareProjectNodeIntEvents2

    '-----------------------------------------------
    Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean)
    Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean)

End Interface
