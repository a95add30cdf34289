''' <summary>
''' Adds sinks for IPACTwareUIKernelEvents3, a plant-node menu, and StartAsyncAction, whose refid
''' reappears in OnStartAsyncAction with a success flag.
''' </summary>
Public Interface IPACTwareUIKernel3

    '---------------------------------------
    Function AddEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean
    Function RemoveEventSink3(ByVal sink As IPACTwareUIKernelEvents3) As Boolean

    '-----------------------------------------------
    Function ShowPlantNodeMenu(ByVal node As IPACTwarePlantNode3) As String
    Function StartAsyncAction(ByVal refid As String, ByVal title As String, ByVal actioncol As IPACTwareAsyncActionProviderCollection) As Boolean

End Interface
