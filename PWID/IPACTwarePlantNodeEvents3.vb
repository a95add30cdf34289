' Per-node sink: each callback names the node by descriptor and passes its project node, caption,
' changed flag or Icon.
Imports System.Drawing

Public Interface IPACTwarePlantNodeEvents3
    Sub OnProjectNode(descriptor As IPACTwareDescriptor, node As IPACTwareProjectNode)
    Sub OnCaption(descriptor As IPACTwareDescriptor, caption As String)
    Sub OnChanged(descriptor As IPACTwareDescriptor, state As Boolean)
    Sub OnIcon(descriptor As IPACTwareDescriptor, icon As Icon)
End Interface
