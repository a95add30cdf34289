' Sink for plant changes: AddPlantNodeValid and RemovePlantNodeValid return Booleans and take the
' same arguments as the matching plant calls. The On callbacks report the node and a success flag
' per refid, and OnChanged passes the changed flag. Icon comes from System.Drawing.
Imports System.Drawing

Public Interface IPACTwarePlantEvents3
    Function AddPlantNodeValid(refid As String, parent As IPACTwarePlantNode3, previous As IPACTwarePlantNode3, caption As String, icon As Icon, projnode As IPACTwareProjectNode) As Boolean
    Sub OnAddPlantNode(refid As String, node As IPACTwarePlantNode3, success As Boolean)
    Sub OnMovePlantNode(refid As String, node As IPACTwarePlantNode3, success As Boolean)
    Sub OnChanged(changed As Boolean)
    Sub OnRemovePlantNode(refid As String, node As IPACTwarePlantNode3, success As Boolean)
    Function RemovePlantNodeValid(refid As String, node As IPACTwarePlantNode3) As Boolean
End Interface
