''' <summary>
''' Per-node change callbacks; each passes an IPACTwareDescriptor together with the new caption,
''' icon, change state, online state or visibility.
''' </summary>
Public Interface IPACTwareProjectNodeEvents

    '-------------------------
    Sub OnCaption(ByVal descriptor As IPACTwareDescriptor, ByVal caption As String)
    Sub OnIcon(ByVal descriptor As IPACTwareDescriptor, ByVal icon As System.Drawing.Icon)
    Sub OnChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeChangeState)
    Sub OnOnlineState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeOnlineState)
    Sub OnVisible(ByVal descriptor As IPACTwareDescriptor, ByVal visible As Boolean)

End Interface
