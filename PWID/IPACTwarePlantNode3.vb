' One plant tree node with a settable caption, icon and linked project node, and read-only parent,
' previous node, children and creation and change dates. Persistent strings are set and read per
' descriptor, and GetPrintStream returns a string for a user interface type and typinfo.
' IPACTwarePlantNodeEvents3 has one callback each for caption, icon, project node and changed.
Imports System.Drawing

Public Interface IPACTwarePlantNode3
    Function AddEventSink(sink As IPACTwarePlantNodeEvents3) As Boolean
    Property Caption As String
    ReadOnly Property ChangeDate As DateTime
    ReadOnly Property Changed As Boolean
    ReadOnly Property Children As IPACTwarePlantNodeCollection3
    ReadOnly Property CreationDate As DateTime
    Function GetPersistentData(Descriptor As IPACTwareDescriptor) As String
    Function GetPrintStream(type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Property Icon As Icon
    ReadOnly Property Parent As IPACTwarePlantNode3
    ReadOnly Property Previous As IPACTwarePlantNode3
    Property ProjectNode As IPACTwareProjectNode
    Function RemoveEventSink(sink As IPACTwarePlantNodeEvents3) As Boolean
    Function SetPersistentData(Descriptor As IPACTwareDescriptor, data As String) As Boolean
End Interface
