''' <summary>
''' Sink registration for IPACTwareUIKernelEvents4; it declares no other members.
''' </summary>
Public Interface IPACTwareUIKernel4

    '---------------------------------------
    Function AddEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean
    Function RemoveEventSink4(ByVal sink As IPACTwareUIKernelEvents4) As Boolean
End Interface
