''' <summary>
''' Callbacks keyed by seqid for shown windows, progress windows and device-menu items, plus one
''' notice that initialisation has finished.
''' </summary>
Public Interface IPACTwareUIKernelEvents
    Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)
    Sub OnShowModalWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)
    Sub OnShowProgressWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow)
    Sub OnShowDeviceMenu(ByVal seqid As String, ByVal item As IPACTwareMenuItem)
    Sub OnInitialisedFinished()


End Interface
