Imports PWID
Imports PWUtil4

''' <summary>
''' The plant hierarchy beside the project. Collection holds every plant node; each node knows its
''' Parent, its Previous sibling (Nothing = first child) and its Children. Nodes are saved by PWDB as
''' persistent objects and come back through CreatePlantNodeFromBlob. Sinks are keyed by descriptor id.
''' </summary>
Public Class clsPlant
    Inherits clsPWBase
    Implements IPACTwarePlant3, IPACTwarePlantInt3, IPACTwareDatabaseEvents

    Private m_Nodes As New clsPlantNodeCollection
    Private m_CallbackCol As New clsCollection
    Private m_Changed As Boolean

    Public Sub New()
        PWDB.AddEventSink(Me)
    End Sub

    Private Function Sinks() As List(Of IPACTwarePlantEvents3)
        Dim list As New List(Of IPACTwarePlantEvents3)
        For Each sink As IPACTwarePlantEvents3 In m_CallbackCol
            list.Add(sink)
        Next
        Return list
    End Function

    ''' <summary>The node under parent whose Previous is prev (prev Nothing: the first child), other than except.</summary>
    Private Function NextSibling(ByVal parent As IPACTwarePlantNode3, ByVal prev As IPACTwarePlantNode3, ByVal except As IPACTwarePlantNode3) As clsPlantNode
        For i As Integer = 1 To m_Nodes.Count
            Dim n As clsPlantNode = m_Nodes.Item(i)
            If n IsNot except AndAlso n.Parent Is parent AndAlso n.Previous Is prev Then Return n
        Next
        Return Nothing
    End Function

    ''' <summary>Puts node after previous under parent; the sibling that followed previous now follows node.</summary>
    Private Sub Link(ByVal node As clsPlantNode, ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3)
        Dim nextnode = NextSibling(parent, previous, node)
        node.SetParent(parent)
        node.SetPrevious(previous)
        If parent IsNot Nothing Then CType(parent, clsPlantNode).AddChild(node)
        If nextnode IsNot Nothing Then nextnode.SetPrevious(node)
    End Sub

    Private Sub Unlink(ByVal node As clsPlantNode)
        Dim nextnode = NextSibling(node.Parent, node, node)
        If nextnode IsNot Nothing Then nextnode.SetPrevious(node.Previous)
        If node.Parent IsNot Nothing Then CType(node.Parent, clsPlantNode).RemoveChild(node)
    End Sub

    ''' <summary>Removes node and its subtree (children first), telling the sinks of each node.</summary>
    Private Sub Drop(ByVal node As clsPlantNode, ByVal refid As String)
        For i As Integer = node.Children.Count To 1 Step -1
            Drop(CType(node.Children.Item(i), clsPlantNode), refid)
        Next
        Unlink(node)
        m_Nodes.Remove(node)
        If PWBO3.SelectedPlantNode Is node Then PWBO3.SelectedPlantNode = Nothing
        For Each sink In Sinks()
            sink.OnRemovePlantNode(refid, node, True)
        Next
        node.Dispose()
    End Sub

    Private Function Contains(ByVal node As IPACTwarePlantNode3) As Boolean
        Return node IsNot Nothing AndAlso m_Nodes.Item(CType(node, IPACTwareDescriptor).id) Is node
    End Function

    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        If m_Changed = flag Then Exit Sub
        m_Changed = flag
        For Each sink In Sinks()
            sink.OnChanged(flag)
        Next
    End Sub

    Friend Function RemoveAllNodes() As Boolean
        Dim refid = clsGuid.GetGuid
        For i As Integer = m_Nodes.Count To 1 Step -1
            Dim node As clsPlantNode = m_Nodes.Item(i)
            If node IsNot Nothing AndAlso node.Parent Is Nothing Then Drop(node, refid)
        Next
        Return m_Nodes.Count = 0
    End Function

    ''' <summary>Drops the link of every plant node to a project node that is removed.</summary>
    Friend Sub RemoveProjectNode(ByVal refid As String, ByVal node As IPACTwareProjectNode)
        If node Is Nothing Then Exit Sub
        For i As Integer = 1 To m_Nodes.Count
            If m_Nodes.Item(i).ProjectNode Is node Then m_Nodes.Item(i).ProjectNode = Nothing
        Next
    End Sub

#Region "IPACTwarePlant3"

    Public Function AddEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean Implements IPACTwarePlant3.AddEventSink
        Return m_CallbackCol.Add(sink, CType(sink, IPACTwareDescriptor).id)
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwarePlantEvents3) As Boolean Implements IPACTwarePlant3.RemoveEventSink
        Return m_CallbackCol.Remove(CType(sink, IPACTwareDescriptor).id)
    End Function

    ''' <summary>
    ''' Adds a node under parent (Nothing: top level) after previous (Nothing: as first child). previous must be a
    ''' child of parent; every sink must agree (AddPlantNodeValid). refid is returned and passed to the sinks.
    ''' </summary>
    Public Function AddPlantNode(ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode, ByRef refid As String) As Boolean Implements IPACTwarePlant3.AddPlantNode
        Dim node As clsPlantNode = Nothing
        refid = clsGuid.GetGuid
        Dim ok = (parent Is Nothing OrElse Contains(parent)) AndAlso (previous Is Nothing OrElse (Contains(previous) AndAlso previous.Parent Is parent))
        For Each sink In Sinks()
            If ok Then ok = sink.AddPlantNodeValid(refid, parent, previous, caption, icon, projnode)
        Next
        If ok Then
            node = New clsPlantNode(parent, previous, caption, icon, projnode)
            Link(node, parent, previous)
            m_Nodes.Add(node)
            SetChangeFlag(True)
        End If
        For Each sink In Sinks()
            sink.OnAddPlantNode(refid, node, ok)
        Next
        Return ok
    End Function

    ''' <summary>
    ''' Moves node under newparent after newprevious; refused when newparent is node or lies below it, or
    ''' newprevious is not a child of newparent. Returns the result as Boolean.
    ''' </summary>
    Public Function MovePlantNode(ByVal newparent As IPACTwarePlantNode3, ByVal newprevious As IPACTwarePlantNode3, ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Object Implements IPACTwarePlant3.MovePlantNode
        refid = clsGuid.GetGuid
        Dim ok = Contains(node) AndAlso (newparent Is Nothing OrElse (Contains(newparent) AndAlso newparent IsNot node AndAlso Not CType(newparent, clsPlantNode).IsParent(node))) _
            AndAlso (newprevious Is Nothing OrElse (Contains(newprevious) AndAlso newprevious IsNot node AndAlso newprevious.Parent Is newparent))
        If ok Then
            Unlink(CType(node, clsPlantNode))
            Link(CType(node, clsPlantNode), newparent, newprevious)
            SetChangeFlag(True)
        End If
        For Each sink In Sinks()
            sink.OnMovePlantNode(refid, node, ok)
        Next
        Return ok
    End Function

    ''' <summary>Removes node with its subtree, if every sink agrees (RemovePlantNodeValid).</summary>
    Public Function RemovePlantNode(ByVal node As IPACTwarePlantNode3, ByRef refid As String) As Boolean Implements IPACTwarePlant3.RemovePlantNode
        refid = clsGuid.GetGuid
        Dim ok = Contains(node)
        For Each sink In Sinks()
            If ok Then ok = sink.RemovePlantNodeValid(refid, node)
        Next
        If ok Then
            Drop(CType(node, clsPlantNode), refid)
            SetChangeFlag(True)
        Else
            For Each sink In Sinks()
                sink.OnRemovePlantNode(refid, node, False)
            Next
        End If
        Return ok
    End Function

    Public ReadOnly Property Changed As Boolean Implements IPACTwarePlant3.Changed
        Get
            Return m_Changed
        End Get
    End Property

    Public ReadOnly Property Collection As IPACTwarePlantNodeCollection3 Implements IPACTwarePlant3.Collection
        Get
            Return m_Nodes
        End Get
    End Property

    Public Function GetPlantNode(ByVal id As String) As IPACTwarePlantNode3 Implements IPACTwarePlant3.GetPlantNode
        Return m_Nodes.Item(id)
    End Function

    Public Sub ReleasePlantNode(ByVal id As String) Implements IPACTwarePlant3.ReleasePlantNode
    End Sub

#End Region

    ''' <summary>Creates a node from its saved data (the parent is loaded first) and hangs it into the tree.</summary>
    Public Function CreatePlantNodeFromBlob(ByVal data As String) As Boolean Implements IPACTwarePlantInt3.CreatePlantNodeFromBlob
        Dim node As New clsPlantNode
        node.SetData(data)
        If node.Parent IsNot Nothing Then CType(node.Parent, clsPlantNode).AddChild(node)
        m_Nodes.Add(node)
        For Each sink In Sinks()
            sink.OnAddPlantNode("", node, True)
        Next
        Return True
    End Function

#Region "IPACTwareDatabaseEvents"

    Public Sub OnLoadData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnLoadData
        SetChangeFlag(False)
    End Sub

    Public Sub OnSaveData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnSaveData
        If Not IO.Path.GetFileName(name).StartsWith("~$") Then SetChangeFlag(False)
    End Sub

    Public Sub OnLockData(ByVal ThisObject As IPACTwareDescriptor) Implements IPACTwareDatabaseEvents.OnLockData
    End Sub

    Public Function OnUnLockData(ByVal ThisObject As IPACTwareDescriptor) As Boolean Implements IPACTwareDatabaseEvents.OnUnLockData
        Return False
    End Function

#End Region

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing AndAlso PWDB IsNot Nothing Then PWDB.RemoveEventSink(Me)
        Return True
    End Function
End Class
