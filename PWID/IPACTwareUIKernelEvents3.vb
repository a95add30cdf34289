''' <summary>
''' Plant-node menu result by seqid and async action outcome by refid.
''' </summary>
Public Interface IPACTwareUIKernelEvents3
    Sub OnShowPlantNodeMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem)
    Sub OnStartAsyncAction(ByVal refid As String, ByVal success As Boolean)

End Interface
