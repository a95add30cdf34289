''' <summary>
''' Callbacks for sinks registered through IPACTwareProjectNode3.AddEventSink3. Each one passes a
''' descriptor with the old and new address, device change state, project node state or tag name, so
''' a sink needs no earlier copy to see what changed.
''' </summary>
Public Interface IPACTwareProjectNodeEvents3

    '-------------------------
    Sub OnAddress(ByVal descriptor As IPACTwareDescriptor, ByVal oldaddress As String, ByVal newaddress As String)
    Sub OnDeviceChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal oldstate As PACTwareEnumDeviceChangeState, ByVal newstate As PACTwareEnumDeviceChangeState)
    Sub OnProejctNodeState(ByVal descriptor As IPACTwareDescriptor, ByVal oldstate As PACTwareEnumProjectNodeState, ByVal newstate As PACTwareEnumProjectNodeState)
    ''' <summary>
    ''' The only callback here that also reports success.
    ''' </summary>
    Sub OnSetTagname(ByVal descriptor As IPACTwareDescriptor, ByVal oldtagname As String, ByVal newtagname As String, ByVal success As Boolean)


End Interface
