''' <summary>
''' Adds plant access: a Plant object, a settable selected plant node and registration of
''' plant-selection sinks.
''' </summary>
Public Interface IPACTwareKernel3
    Function AddEventSink3(sink As IPACTwareKernelEvents3) As Boolean
    Function RemoveEventSink3(sink As IPACTwareKernelEvents3) As Boolean
    ReadOnly Property Plant As IPACTwarePlant3
    Property SelectedPlantNode As IPACTwarePlantNode3
End Interface
