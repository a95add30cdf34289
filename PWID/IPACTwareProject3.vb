''' <summary>
''' Adds separately named sink methods for IPACTwareProjectEvents3 and a TriggerProjectChange call.
''' </summary>
Public Interface IPACTwareProject3

    Function AddEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean
    Function RemoveEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean
    Function TriggerProjectChange() As Boolean


End Interface
