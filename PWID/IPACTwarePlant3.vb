' Plant tree of IPACTwarePlantNode3 items that can reference project nodes, with add and move
' placed by parent and previous node. Add, move and remove each pass a refid ByRef, and
' IPACTwarePlantEvents3 offers valid checks for add and remove plus result callbacks for all three
' keyed by refid. GetPlantNode and ReleasePlantNode take the same id string.
Imports System.Drawing

Public Interface IPACTwarePlant3
    Function AddEventSink(sink As IPACTwarePlantEvents3) As Boolean
    Function AddPlantNode(parent As IPACTwarePlantNode3, previous As IPACTwarePlantNode3, caption As String, icon As Icon, projnode As IPACTwareProjectNode, ByRef refid As String) As Boolean
    ''' <summary>
    ''' Returns an Object, whereas the add and remove calls return Boolean.
    ''' </summary>
    Function MovePlantNode(newparent As IPACTwarePlantNode3, newprevious As IPACTwarePlantNode3, node As IPACTwarePlantNode3, ByRef refid As String) As Object
    ReadOnly Property Changed As Boolean
    ReadOnly Property Collection As IPACTwarePlantNodeCollection3
    Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode3
    Sub ReleasePlantNode(ByVal id As String)
    Function RemoveEventSink(sink As IPACTwarePlantEvents3) As Boolean
    Function RemovePlantNode(node As IPACTwarePlantNode3, ByRef refid As String) As Boolean
End Interface
