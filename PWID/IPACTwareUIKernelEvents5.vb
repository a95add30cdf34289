''' <summary>
''' Overloads keeps the inherited OnShowWindow, so implementers supply both signatures.
''' </summary>
Public Interface IPACTwareUIKernelEvents5
    Inherits IPACTwareUIKernelEvents
    Overloads Sub OnShowWindow(ByVal seqid As String, ByVal wnd As IPACTwareWindow, ByVal activatedExisting As Boolean)

End Interface
