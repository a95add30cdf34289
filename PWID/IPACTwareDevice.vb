''' <summary>
''' Device-side operations on project nodes: create under a parent from a clipboard node and a
''' catalogue node, delete with a permanent flag, move to a new parent, and exchange a node for
''' another catalogue node. IPACTwareDeviceEvents has one callback for each of GetCatalogueNodes,
''' CreateNode, DeleteNode and MoveNode, and exchanges report through the OnExchangeProjectNode
''' event instead.
''' </summary>
Public Interface IPACTwareDevice
    Function AddEventSink(sink As IPACTwareDeviceEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareDeviceEvents) As Boolean
    Function GetCatalogueNodes() As Boolean
    Function CreateNode(parent As IPACTwareProjectNode, clipboard As IPACTwareProjectNode, cataloguenode As IPACTwareCatalogueNode) As Boolean
    Function DeleteNode(node As IPACTwareProjectNode, deletepermanent As Boolean) As Boolean
    Function MoveNode(node As IPACTwareProjectNode, newparentnode As IPACTwareProjectNode) As Boolean
    Property Language As Integer
    ''' <summary>
    ''' Takes a refid String; IOnExchangeProjectNodeEventArgs carries a RefId beside the new node
    ''' and an error reason.
    ''' </summary>
    Function ExchangeProjectNode(ByVal prjnod As IPACTwareProjectNode, ByVal cataloguenod As IPACTwareCatalogueNode, ByVal refid As String) As Boolean
    Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler
End Interface
