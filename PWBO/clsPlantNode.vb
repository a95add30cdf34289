' Models one node of the plant tree: a caption, an icon, an optional project node, parent and
' predecessor links, child nodes, and persistent data strings kept per client descriptor id. The
' Caption, Icon and ProjectNode setters and SetPersistentData notify the registered event sinks
' and mark the node changed, which also marks the plant changed. GetData writes the node to a
' keyed text record and clears the change flag. SetData reads such a record back, holding parent,
' predecessor and project node only as ids, which the Parent, Previous and ProjectNode getters
' turn into references on first access. The constructor with arguments and SetData register the
' node with PWDB, and Dispose unregisters it.
Imports PWID
Imports PWUtil4
Imports PWUtil4.Resources
Imports System.IO
Imports System.ComponentModel

''' <summary>
''' Represents a node in the plant tree.
''' </summary>
Public Class clsPlantNode
    Inherits clsPWBase

    Implements IPACTwarePlantNode3, IPACTwarePersistentData
    Public Delegate Sub AddProjectNodeDelegate(ByVal refid As String, ByVal node As IPACTwareProjectNode)
    Public Delegate Sub RemoveProjectNodeDelegate(ByVal refid As String, ByVal node As IPACTwareProjectNode)
    ''' <summary>
    ''' Written by GetData as the record version. SetData stores the version it reads in
    ''' m_DataVersion, and only "1" or "2" there makes the Previous getter repair the loaded
    ''' predecessor.
    ''' </summary>
    Private Const CAKTVERSION As String = "3" 'data-version 3
    ''' <summary>
    ''' Record keys shared by GetData and SetData. DataId and Data are suffixed with a 1-based
    ''' index, one pair per persistent data entry.
    ''' </summary>
    Private Const CNODE_VERSION As String = "Version"
    Private Const CNODE_ID As String = "Id"
    Private Const CNODE_PROJECTNODE As String = "ProjectNode"
    Private Const CNODE_DATAID As String = "DataId"
    Private Const CNODE_DATA As String = "Data"
    Private Const CNODE_CREATIONDATE As String = "CreationDate"
    Private Const CNODE_CHANGEDATE As String = "ChangeDate"
    Private Const CNODE_CAPTION As String = "Caption"
    Private Const CNODE_ICON As String = "Icon"
    Private Const CNODE_PARENT As String = "Parent"
    Private Const CNODE_PREVIOUS As String = "Previous"

    ''' <summary>
    ''' Cached descriptor id. While empty, the id getter takes it from the base class; SetData
    ''' overwrites it with the stored id.
    ''' </summary>
    Private m_Id As String = ""
    Private m_ProjectNode As IPACTwareProjectNode
    ''' <summary>
    ''' Project node id read by SetData and not yet resolved; it is cleared on the first ProjectNode
    ''' read.
    ''' </summary>
    Private m_ProjectNodeId As String

    Private m_ChildNodeCol As clsPlantNodeCollection
    ''' <summary>
    ''' Parent and predecessor ids read by SetData, pending until the Parent or Previous getter
    ''' resolves them.
    ''' </summary>
    Private m_ParentId As String = ""
    Private m_PreviousId As String = ""

    Private m_Parent As IPACTwarePlantNode3
    Private m_Previous As IPACTwarePlantNode3


    ''' <summary>
    ''' Persistent data as clsDataSet entries keyed by descriptor id, and event sinks keyed by the
    ''' sink's descriptor ID.
    ''' </summary>
    Private m_PersDataCol As clsCollection
    Private m_CallbackCol As clsCollection

    Private m_Changed As Boolean = False

    Private m_ChangeDate As DateTime
    Private m_CreationDate As DateTime

    Private m_Icon As Icon = Nothing
    Private m_Caption As String = ""
    ''' <summary>
    ''' Version of the data last loaded or saved; GetData resets it to CAKTVERSION.
    ''' </summary>
    Private m_DataVersion As String = CAKTVERSION

    ''' <summary>
    ''' Sets the change status
    ''' </summary>
    ''' <param name="flag">The new change status</param>
    Private Sub SetChangeFlag(ByVal flag As Boolean)
        ' Only a real change of state notifies sinks and stamps the change date, so repeated calls
        ' with the same value do nothing.
        If (m_Changed = flag) Then Exit Sub
        m_Changed = flag
        ' The date is stamped on clearing as well, so GetData, which clears the flag after
        ' writing, moves ChangeDate past the value it just saved.
        m_ChangeDate = Now
        For i As Integer = 1 To m_CallbackCol.Count
            Dim sink As IPACTwarePlantNodeEvents3 = m_CallbackCol.Item(i)
            ' A sink that throws is logged and the loop goes on to the remaining sinks.
            Try
                sink.OnChanged(Me, m_Changed)
            Catch ex As Exception
                ShowData(PROT_ERROR, "Error in callback IPACTwarePlantNodeEvents3->OnChange. Error: " & ex.Message)
            End Try
        Next i
        ' Only setting the flag reaches the plant; clearing a node leaves the plant flag as it is.
        If flag = True Then
            CType(PWBO3.Plant, clsPlant).SetChangeFlag(True)
        End If
    End Sub

    ''' <summary>
    ''' Checks, if the given plantnode is a parent to this node recursivly
    ''' </summary>
    ''' <param name="node">The potentiell parent node</param>
    ''' <returns>True, if the given plantnode is a parent, otherwise false</returns>
    Public Function IsParent(ByVal node As IPACTwarePlantNode3) As Boolean
        ' Walks up from this node's parent, comparing references, until a node with no parent is
        ' reached; the node itself never counts as its own parent.
        IsParent = False
        Dim pnode As IPACTwarePlantNode3
        pnode = Parent
        Do Until pnode Is Nothing
            If (node Is pnode) Then
                IsParent = True
                Exit Do
            End If
            pnode = pnode.Parent
        Loop
    End Function


    ''' <summary>
    ''' set the information of the previous plantnode
    ''' </summary>
    ''' <param name="previous">The predecessor</param>
    Public Sub SetPrevious(ByVal previous As IPACTwarePlantNode3)
        If Not previous Is Nothing Then
            If previous.Previous Is Me Then
            End If
        End If
        ' Only the reference is set. An id loaded by SetData stays, and the Previous getter uses
        ' it whenever m_Previous is Nothing.
        m_Previous = previous
    End Sub

    ''' <summary>
    ''' Set the information of the parent node
    ''' </summary>
    ''' <param name="parent">The parent node</param>
    Public Sub SetParent(ByVal parent As IPACTwarePlantNode3)
        ' Only the link is stored; the child collections of the old and new parent are changed
        ' separately through RemoveChild and AddChild.
        m_Parent = parent
    End Sub

    ''' <summary>
    ''' Adds a child node
    ''' </summary>
    ''' <param name="node">The child node</param>
    Public Sub AddChild(ByVal node As IPACTwarePlantNode3)
        ' After Dispose the collection is Nothing, so the call is ignored.
        If Not m_ChildNodeCol Is Nothing Then
            m_ChildNodeCol.Add(node)
        End If
    End Sub

    ''' <summary>
    ''' Removes a child node
    ''' </summary>
    ''' <param name="node">the child node</param>
    Public Sub RemoveChild(ByVal node As IPACTwarePlantNode3)
        If Not m_ChildNodeCol Is Nothing Then
            m_ChildNodeCol.Remove(node)
        End If
    End Sub

#Region "IPACTwareDescriptor"

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PLANTVIEWNODE
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' Once an id is set, here or by SetData, it is kept and the base value is not asked
            ' again.
            If m_Id = "" Then
                m_Id = MyBase.IPACTwareDescriptor_id
            End If
            Return m_Id
        End Get
    End Property

#End Region

#Region "IPACTwarePlantNode3"

    Public Function AddEventSink(ByVal sink As IPACTwarePlantNodeEvents3) As Boolean Implements IPACTwarePlantNode3.AddEventSink
        Dim ret As Boolean = True
        Try
            TraceIn()
            ' The sink must also be a descriptor, because its ID is the collection key.
            Dim desc As IPACTwareDescriptor = sink
            Try
                ' A False result and an exception from Add, such as for an ID already present,
                ' both end as failure.
                ret = m_CallbackCol.Add(sink, desc.ID)
            Catch ex As Exception
                ret = False
            End Try
            If ret = False Then
                ShowData(PROT_ERROR, "Eventsink already defined! (" + desc.ID + ")")
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Property Caption() As String Implements IPACTwarePlantNode3.Caption
        Get
            Return m_Caption
        End Get
        Set(ByVal Value As String)
            Try
                Dim ev As IPACTwarePlantNodeEvents3
                Dim i As Integer
                TraceIn()
                ' Sinks and the change flag are touched only when the caption really changes.
                If m_Caption <> Value Then
                    m_Caption = Value
                    For i = 1 To m_CallbackCol.Count
                        ev = m_CallbackCol.Item(i)
                        ' A sink that throws here ends the loop: the outer handler reports it and
                        ' SetChangeFlag is skipped, although m_Caption is already updated.
                        ev.OnCaption(Me, m_Caption)
                    Next i
                    SetChangeFlag(True)
                End If
                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    ReadOnly Property Changed() As Boolean Implements IPACTwarePlantNode3.Changed
        Get
            Return m_Changed
        End Get
    End Property

    ReadOnly Property ChangeDate() As Date Implements IPACTwarePlantNode3.ChangeDate
        Get
            Return m_ChangeDate
        End Get
    End Property

    ReadOnly Property Children() As IPACTwarePlantNodeCollection3 Implements IPACTwarePlantNode3.Children
        Get
            ' Returns the live collection, which is Nothing after Dispose.
            Return m_ChildNodeCol
        End Get
    End Property

    ReadOnly Property CreationDate() As Date Implements IPACTwarePlantNode3.CreationDate
        Get
            Return m_CreationDate
        End Get
    End Property


    Public Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String Implements IPACTwarePlantNode3.GetPersistentData
        Dim ret As String = ""
        Try
            TraceIn()
            Dim ds As clsDataSet = Nothing
            Try
                ' A failed lookup is swallowed, so a descriptor with no stored data gets "".
                ds = m_PersDataCol.Item(Descriptor.id)
            Catch ex As Exception

            End Try
            If Not ds Is Nothing Then
                ret = ds.Data
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwarePlantNode3.GetPrintStream
        ' No print data is produced; the result is always "".
        Dim ret As String = ""
        Try
            TraceIn()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Property Icon() As Icon Implements IPACTwarePlantNode3.Icon
        Get
            Return m_Icon
        End Get
        Set(ByVal Value As Icon)
            ' Compared by reference. There is no handler in this setter, so an exception from a
            ' sink reaches the caller.
            If m_Icon Is Value Then Exit Property
            m_Icon = Value
            For i As Integer = 1 To m_CallbackCol.Count
                Dim ev As IPACTwarePlantNodeEvents3 = m_CallbackCol.Item(i)
                ev.OnIcon(Me, m_Icon)
            Next i
            SetChangeFlag(True)
        End Set
    End Property

    ReadOnly Property Parent() As IPACTwarePlantNode3 Implements IPACTwarePlantNode3.Parent
        Get
            ' Resolved through the plant on first access. The id is cleared even if the lookup
            ' returns Nothing, so the lookup is not repeated.
            If m_Parent Is Nothing And m_ParentId <> "" Then
                m_Parent = PWBO3.Plant.GetPlantNode(m_ParentId)
                m_ParentId = ""
            End If
            Return m_Parent
        End Get
    End Property

    ReadOnly Property Previous() As IPACTwarePlantNode3 Implements IPACTwarePlantNode3.Previous
        Get
            Dim siblings As IPACTwarePlantNodeCollection3
            Dim i As Integer

            ' Resolved on first access like Parent.
            If m_Previous Is Nothing And m_PreviousId <> "" Then
                m_Previous = PWBO3.Plant.GetPlantNode(m_PreviousId)
                m_PreviousId = ""
                ' Data from versions 1 and 2 is repaired. A predecessor equal to the parent
                ' becomes Nothing. With a parent, a predecessor that is not among its children is
                ' replaced by the predecessor's own parent, one level only. Without a parent, the
                ' predecessor is replaced by the top of its parent chain. Example: parent P,
                ' stored predecessor X whose parent is S, a child of P; X is not in P.Children, so
                ' S becomes the predecessor.
                If (m_DataVersion = "1" Or m_DataVersion = "2") And Not m_Previous Is Nothing Then
                    Dim checked As Boolean = False
                    ' Calling Parent here also resolves m_Parent, which the sibling check below
                    ' reads directly.
                    If m_Previous Is Parent Then
                        m_Previous = Nothing
                    Else
                        If Not Parent Is Nothing Then
                            siblings = m_Parent.Children
                            If Not siblings Is Nothing Then
                                checked = False
                                For i = 1 To siblings.Count
                                    If siblings.Item(i) Is m_Previous Then
                                        checked = True
                                        Exit For
                                    End If
                                Next i
                                If checked = False Then
                                    m_Previous = m_Previous.Parent
                                End If
                            End If
                        Else
                            If Not m_Previous.Parent Is Nothing Then
                                Do
                                    m_Previous = m_Previous.Parent
                                Loop Until m_Previous.Parent Is Nothing
                            End If
                        End If
                    End If
                End If
            End If
            Return m_Previous
        End Get
    End Property

    Property ProjectNode() As IPACTwareProjectNode Implements IPACTwarePlantNode3.ProjectNode
        Get
            ' Unlike Parent and Previous, the lookup goes through the project, not the plant.
            If m_ProjectNode Is Nothing And m_ProjectNodeId <> "" Then
                m_ProjectNode = PWBO.Project.GetProjectNode(m_ProjectNodeId)
                m_ProjectNodeId = ""
            End If
            Return m_ProjectNode
        End Get
        Set(ByVal Value As IPACTwareProjectNode)
            Try
                Dim ev As IPACTwarePlantNodeEvents3
                Dim i As Integer
                TraceIn()
                ' Compared by reference. A pending m_ProjectNodeId is not cleared, so setting
                ' Nothing before the first read still lets the getter load the stored node.
                If Not m_ProjectNode Is Value Then
                    m_ProjectNode = Value
                    For i = 1 To m_CallbackCol.Count
                        ev = m_CallbackCol.Item(i)
                        ev.OnProjectNode(Me, m_ProjectNode)
                    Next i
                    SetChangeFlag(True)
                End If
                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Public Function RemoveEventSink(ByVal sink As IPACTwarePlantNodeEvents3) As Boolean Implements IPACTwarePlantNode3.RemoveEventSink
        Dim ret As Boolean = False
        Try
            TraceIn()
            ' After disposal the sink collection is gone, so removal is reported as done without
            ' touching it.
            If Me.IsDisposed Then
                ret = True
            Else
                Dim desc As IPACTwareDescriptor = sink
                Try
                    ' Keyed by the sink's ID; if Remove throws, the result stays False.
                    m_CallbackCol.Remove(desc.ID)
                    ret = True
                Catch ex As Exception

                End Try
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean Implements IPACTwarePlantNode3.SetPersistentData
        Dim ret As Boolean = False
        Try
            TraceIn()
            ' Returns False after disposal.
            If Not Me.IsDisposed Then
                Try
                    ' Any earlier entry for this descriptor is removed first, so each descriptor
                    ' id holds one entry; when none exists the error is ignored.
                    m_PersDataCol.Remove(Descriptor.id)
                Catch ex As Exception

                End Try
                Dim ds As New clsDataSet(Descriptor.id, data)
                m_PersDataCol.Add(ds, Descriptor.id)
                SetChangeFlag(True)
                ret = True
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

#End Region

#Region "IPACTwarePersistentData"

    Private ReadOnly Property IPACTwarePersistentData_Changed() As Boolean Implements IPACTwarePersistentData.Changed
        Get
            Return m_Changed
        End Get
    End Property

    Function GetData() As String Implements IPACTwarePersistentData.GetData
        Dim data As String = ""
        Dim i As Long
        Dim persData As clsDataSet

        Try
            TraceIn()
            ' Builds a PLANTNODE record in memory and returns it as UTF-8 text.
            Using ms As New MemoryStream()
                Using writer As New PWDataWriter(ms, "PLANTNODE", CAKTVERSION)

                    ' After saving, the data counts as current, so the Previous repair for
                    ' versions 1 and 2 no longer applies.
                    m_DataVersion = CAKTVERSION

                    writer.AddData(CNODE_VERSION, CAKTVERSION)
                    writer.AddData(CNODE_ID, CType(Me, IPACTwareDescriptor).id)
                    writer.AddData(CNODE_CHANGEDATE, m_ChangeDate)
                    writer.AddData(CNODE_CREATIONDATE, m_CreationDate)
                    writer.AddData(CNODE_CAPTION, m_Caption)
                    writer.AddData(CNODE_ICON, m_Icon)
                    ' Going through the properties resolves pending ids before writing; an id that
                    ' fails to resolve is written as "".
                    If ProjectNode Is Nothing Then
                        writer.AddData(CNODE_PROJECTNODE, "")
                    Else
                        writer.AddData(CNODE_PROJECTNODE, CType(ProjectNode, IPACTwareDescriptor).id())
                    End If
                    If Parent Is Nothing Then
                        writer.AddData(CNODE_PARENT, "")
                    Else
                        writer.AddData(CNODE_PARENT, CType(Parent, IPACTwareDescriptor).id)
                    End If
                    If Previous Is Nothing Then
                        writer.AddData(CNODE_PREVIOUS, "")
                    Else
                        writer.AddData(CNODE_PREVIOUS, CType(Previous, IPACTwareDescriptor).id)
                    End If
                    ' Entries are written as DataId1/Data1, DataId2/Data2 and so on. Trim removes
                    ' the leading space Str gives positive numbers: Str(2) is " 2", so the key
                    ' becomes "DataId2". SetData reads until the first missing index.
                    For i = 1 To m_PersDataCol.Count
                        persData = m_PersDataCol.Item(i)
                        writer.AddData(CNODE_DATAID & Trim(Str(i)), persData.Key)
                        writer.AddData(CNODE_DATA & Trim(Str(i)), persData.Data)
                    Next i

                    ' The writer is closed before the buffer is read, so its output is complete in
                    ' the stream.
                    writer.Close()
                    SetChangeFlag(False)

                    data = Text.Encoding.UTF8.GetString(ms.ToArray)
                End Using
            End Using
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return data
    End Function

    Function LockData() As Boolean Implements IPACTwarePersistentData.LockData
        Return True
    End Function

    ReadOnly Property ParentNode() As IPACTwareDescriptor Implements IPACTwarePersistentData.ParentNode
        Get
            ' A node without a parent reports the PWBO object as its persistence parent.
            If Parent Is Nothing Then
                Return CType(PWBO, IPACTwareDescriptor)
            Else
                Return CType(Parent, IPACTwareDescriptor)
            End If
        End Get
    End Property

    Public Sub SetData(ByVal data As String) Implements IPACTwarePersistentData.SetData
        Dim i As Long = 1

        Try
            TraceIn()
            Using ms As New MemoryStream(Text.Encoding.UTF8.GetBytes(data))
                Using reader As New PWDataReader(ms, True)
                    Dim datafield As String
                    Dim dataid As String = ""
                    datafield = ""

                    ' Absent fields fall back to the given defaults. A missing version becomes "",
                    ' which does not trigger the Previous repair.
                    reader.GetValue(CNODE_VERSION, m_DataVersion, "")

                    reader.GetValue(CNODE_CAPTION, m_Caption, "")
                    ' Missing dates become the load time.
                    reader.GetValue(CNODE_CREATIONDATE, m_CreationDate, Now)
                    reader.GetValue(CNODE_CHANGEDATE, m_ChangeDate, Now)
                    ' Only ids are stored here. References already set in m_Parent, m_Previous or
                    ' m_ProjectNode are kept, and the ids are used only where those are Nothing.
                    reader.GetValue(CNODE_PARENT, m_ParentId, "")
                    reader.GetValue(CNODE_PREVIOUS, m_PreviousId, "")
                    reader.GetValue(CNODE_PROJECTNODE, m_ProjectNodeId, "")
                    reader.GetValue(CNODE_ICON, m_Icon, Nothing)
                    ' A record without an Id leaves m_Id empty, so the descriptor id falls back to
                    ' the base class.
                    reader.GetValue(CNODE_ID, m_Id, "")
                    ' The loaded entries replace all persistent data held before.
                    m_PersDataCol = New clsCollection
                    Do While True
                        ' The default Nothing marks the end. Example: with DataId1 and DataId2
                        ' present and DataId3 absent, two entries are loaded.
                        reader.GetValue(CNODE_DATAID & Trim(Str(i)), dataid, Nothing)
                        If dataid Is Nothing Then
                            Exit Do
                        End If
                        reader.GetValue(CNODE_DATA & Trim(Str(i)), datafield, "")
                        m_PersDataCol.Add(New clsDataSet(dataid, datafield), dataid)
                        i = i + 1
                    Loop
                    'Deletes itself from PWDB
                    PWDB.RemovePersistentObject(Me)
                    ' Removal and re-adding come after every field, including m_Id, has been read.
                    PWDB.AddPersistentObject(Me)
                    ' Set directly instead of through SetChangeFlag, so loading raises no
                    ' OnChanged, leaves the plant flag alone and keeps the loaded ChangeDate.
                    m_Changed = False
                End Using
            End Using
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    Function UnlockData() As Boolean Implements IPACTwarePersistentData.UnlockData
        Unlockdata = False
    End Function

#End Region

    ''' <summary>
    ''' Used before SetData. It does not register with PWDB and starts unchanged; SetData does the
    ''' registration.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_CallbackCol = New clsCollection
        m_PersDataCol = New clsCollection
        m_ChildNodeCol = New clsPlantNodeCollection
        m_ChangeDate = Now
        m_CreationDate = Now
        m_Changed = False

    End Sub
    ''' <summary>
    ''' a new plantnode
    ''' </summary>
    ''' <param name="parent">The parent plantnode</param>
    ''' <param name="previous">The predessor plantnode</param>
    ''' <param name="caption">The caption</param>
    ''' <param name="icon">The icon</param>
    ''' <param name="projnode">The projectnode of this plantnode</param>
    Public Sub New(ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, ByVal caption As String, ByVal icon As Icon, ByVal projnode As IPACTwareProjectNode)
        ' The node is not added to the parent's children here; callers do that through AddChild.
        MyBase.New()
        m_CallbackCol = New clsCollection
        m_PersDataCol = New clsCollection
        m_ChildNodeCol = New clsPlantNodeCollection
        m_Parent = parent
        m_Previous = previous
        m_Caption = caption
        m_Icon = icon
        m_ProjectNode = projnode
        m_ChangeDate = Now
        m_CreationDate = Now
        ' Marked changed directly, with no sink notification and no plant flag.
        m_Changed = True
        PWDB.AddPersistentObject(Me)
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False
        Dim ret As Boolean = False
        If disposing Then
            Try
                ' Only managed disposal unregisters from PWDB. If that throws, the references stay
                ' and False is returned.
                PWDB.RemovePersistentObject(Me)
                ret = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            ret = True
        End If
        If ret Then
            ' Clearing these makes AddChild and RemoveChild no-ops and makes RemoveEventSink and
            ' SetPersistentData take their disposed paths.
            m_CallbackCol = Nothing
            m_ChildNodeCol = Nothing
            m_PersDataCol = Nothing
            m_Parent = Nothing
            m_Previous = Nothing
            m_ProjectNode = Nothing
        End If
        Return ret
    End Function

End Class
