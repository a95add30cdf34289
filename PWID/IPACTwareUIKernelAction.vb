''' <summary>
''' Declares a project-node action for a user-interface type, and a node exchange that takes the
''' node as an object and uses the same handler type as IPACTwareProject.OnExchangeProjectNode.
''' </summary>
Public Interface IPACTwareUIKernelAction
    'Starten einer PNAddin-Funktion in einem derzeit nicht verfügbaren Addin
    '---------------------------------------
    Function DoProjectNodeAction(ByVal projectnode As IPACTwareProjectNode, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    '---------------------------------------
    Function ExchangeProjectNode(ByVal prjnod As IPACTwareProjectNode, ByVal refid As String) As Boolean
    Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler
End Interface
