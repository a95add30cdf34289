' Represents one channel below a device node in a project tree. The node holds the channel's name,
' comment, visibility, supported protocols and per-descriptor persistent data strings. It is built
' either from a key/value string parsed with PWDataReader or from explicit arguments. GetData
' writes the same keys back with PWDataWriter, so the key names and their numbering must stay the
' same in both directions. Changes to visibility and change state are pushed to the registered
' IPACTwareProjectNodeEvents sinks, and changed persistent data triggers a project change. Online
' state and the main menu are taken from the parent node's DTM wrapper, and many interface members
' return fixed values.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports PWID
Imports PWUtil4
Imports PWCategoryInfo
Imports PACTwareHelper

''' <summary>
''' The node registers itself with PWDB in both constructors and removes itself in Dispose.
''' Device-side work such as menus and online state is routed through the parent clsProjectNode
''' rather than done by the channel itself.
''' </summary>
Public Class clsProjectNodeChannel
    Inherits clsPWBase
    Implements IPACTwareProjectNode
    Implements IPACTwareProjectNodeInt
    Implements IPACTwareProjectNodeTopology
    Implements IPACTwareControlInformation
    Implements IPACTwarePersistentData

#Region " Private constants "
    ''' <summary>
    ''' Written both as the writer's version argument and as the "Version" key in GetData.
    ''' </summary>
    Const CAKTVERSION As String = "1"
    ''' <summary>
    ''' Prog id returned by GetUserInterfaceProgId for every interface type except
    ''' PW_FRM_PROPERTIES.
    ''' </summary>
    Const CCTRL_PARAMETER As String = "ctrlChannelParameter"
    Const CCTRL_PROPERTIES As String = "ctrlProperties"
#End Region

#Region " Private members "
    ''' <summary>
    ''' Returned by Caption, Tagname, DeviceName and the Name override, and used as the lookup key
    ''' when the parent's DTM wrapper builds the main menu.
    ''' </summary>
    Private m_ChannelName As String
    ''' <summary>
    ''' Kept in sync by OnAddChild and OnRemoveChild, and exposed through Childs.
    ''' </summary>
    Private m_ChildCol As clsProjectNodeCollection
    ''' <summary>
    ''' Holds the single parent passed to the constructor. OnlineState and ParentNode read it as
    ''' item 1.
    ''' </summary>
    Private m_ParentsCol As IPACTwareProjectNodeCollection
    ''' <summary>
    ''' Set only when the parent is a clsProjectNode. When it is Nothing, the menu, dynamic
    ''' visibility updates, parent change flagging and DTM behavior visibility rules are skipped.
    ''' </summary>
    Private m_ParentNode As clsProjectNode
    Private m_VisibleFlag As Boolean

    Private m_ChangeState As PACTwareEnumNodeChangeState
    Private m_Icon As Icon
    Private m_SystemTag As String

    ''' <summary>
    ''' Both callback collections are keyed by the sink's IPACTwareDescriptor id, so each sink id
    ''' can hold one entry.
    ''' </summary>
    Private m_CallbackIntCol As clsCollection
    Private m_CallbackCol As clsCollection
    ''' <summary>
    ''' Maps a descriptor id to a clsDataSet. Every read-modify-write goes through SyncRoot, because
    ''' it is filled, replaced and serialized from different methods.
    ''' </summary>
    Private m_PersDataCol As clsCollection
    Private m_CreationDate As Date
    Private m_ChangeDate As Date

    Private m_Comment As String
    ''' <summary>
    ''' Sticky flag: while it is set, every ChangeState assignment is forced to
    ''' ID_PSTATE_PERSISTENTMODIFIED. Only GetData clears it.
    ''' </summary>
    Private m_CommentChanged As Boolean
    Private m_CatalogueNode As IPACTwareCatalogueNode
    Private m_SingleChannelFlag As Boolean

    ''' <summary>
    ''' Id of the property window opened for this node. DeleteProjectNode looks it up in
    ''' PWPOWindowCol to close that window.
    ''' </summary>
    Private m_PropertyWindowId As String

    Private m_SortKey As String = ""

    Private m_PrivateDialogsEnabled As Boolean = True

    Public Event OnDeviceNameChanged(sender As Object, e As IProjectNodeActionEventArgs) _
        Implements PWID.IPACTwareProjectNode.OnDeviceNameChanged

    Public Event OnSortKeyChanged(sender As Object, e As IProjectNodeActionEventArgs) Implements PWID.IPACTwareProjectNode.OnSortKeyChanged

    Public Event OnPrivateDialogsEnabledChanged(sender As Object, e As IProjectNodeActionEventArgs) Implements PWID.IPACTwareProjectNode.OnPrivateDialogsEnabledChanged

#End Region

#Region " Constructor / Destructor "

   ''' <summary>
   ''' Restores a channel from the UTF-8 text that GetData produced. Missing keys fall back to the
   ''' third GetValue argument: Now for the dates, empty strings, and False for SingleChannel.
   ''' </summary>
   Friend Sub New(ByRef parentnode As IPACTwareProjectNode, systemtag As String, data As String)
      Using instream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(data))
         Using reader As Resources.PWDataReader = New Resources.PWDataReader(instream, True)
            'Use the reader.....
            Dim protocolname As String = ""
            Dim datastr As String = ""
            Dim id As String = ""
            Dim suppprots As clsProtocolCollection
            Dim p As Integer
            Dim nodchan As clsProjectNodeCollection

            ' The collections must exist before the parent is added and before any later call uses
            ' them. The parent is the only entry of m_ParentsCol.
            m_CallbackIntCol = New clsCollection
            m_CallbackCol = New clsCollection
            m_PersDataCol = New clsCollection
            m_ChildCol = New clsProjectNodeCollection
            m_ParentsCol = New clsProjectNodeCollection
            CType(m_ParentsCol, clsProjectNodeCollection).Add(parentnode, Nothing)
            If TypeOf (parentnode) Is clsProjectNode Then
               m_ParentNode = CType(parentnode, clsProjectNode)
            End If

            m_SystemTag = systemtag

            reader.GetValue("CreationDate", m_CreationDate, Now)
            reader.GetValue("ChangeDate", m_ChangeDate, Now)
            reader.GetValue("Name", m_ChannelName, "")
            reader.GetValue("Comment", m_Comment, "")
            reader.GetValue("SingleChannel", m_SingleChannelFlag, False)
            ' Visibility is resolved in a fixed order: first the global creation default, then
            ' single-channel display, then the parent's DTM behavior, then the stored "Visible"
            ' value. For example, a default of False with SingleChannel True and
            ' DisplaySingleChannel True gives True, DTM behavior No turns it to False, and a
            ' stored Visible of True ends at True.
            m_VisibleFlag = PWDOInt.ChannelVisibleOnCreation
            ' The Or only runs when m_VisibleFlag is False, so the result is simply
            ' DisplaySingleChannel. The flag can be raised here but never lowered.
            If m_SingleChannelFlag = True And m_VisibleFlag = False Then
               m_VisibleFlag = m_VisibleFlag Or PWDOInt.DisplaySingleChannel
            End If
            If m_ParentNode IsNot Nothing Then
               ' The parent's catalogue object must be a clsCatalogueNode. This code has no Try,
               ' so a failed cast leaves the constructor with an exception.
               With CType(parentnode.CatalogueObject, clsCatalogueNode)
                  Dim tmp As enumYesNoDynamic = .DtmBehavior.ChannelInitialVisible
                  'DTMBEHAVIOR_CHILDRENFIRST_yes, DTMBEHAVIOR_CHILDRENFIRST_no, DTMBEHAVIOR_CHILDRENFIRST_dynamic
                  If tmp = enumYesNoDynamic.Yes Then
                     m_VisibleFlag = True
                  ElseIf tmp <> enumYesNoDynamic.NotSet Then
                     m_VisibleFlag = False
                  End If
               End With
            End If
            ' A stored "Visible" key always wins. The computed value only serves as the default
            ' when the key is absent.
            reader.GetValue("Visible", m_VisibleFlag, m_VisibleFlag)

            suppprots = New clsProtocolCollection

            ' Reads ProtocollId1, ProtocollId2 and so on until the first missing or empty id, so
            ' the numbering must run gap-free from 1. Trim(Str(p)) removes the leading blank that
            ' Str puts before positive numbers: Str(3) is " 3", which becomes "ProtocollId3".
            p = 1
            Do
               reader.GetValue("ProtocollId" & Trim(Str(p)), id, "")
               If id <> "" Then
                  reader.GetValue("Protocoll" & Trim(Str(p)), protocolname, "")
                  suppprots.Add(New clsProtocol(id, protocolname))
                  p += 1
               End If
            Loop Until id = ""

            ' Uses the same numbering scheme as the protocols, with DataId/Data pairs. Each set is
            ' stored under its own id, so GetPersistentData can find it by descriptor id.
            SyncLock m_PersDataCol.SyncRoot
               p = 1
               Do
                  reader.GetValue("DataId" & Trim(Str(p)), id, "")
                  If id <> "" Then
                     reader.GetValue("Data" & Trim(Str(p)), datastr, "")
                     m_PersDataCol.Add(New clsDataSet(id, datastr), id, Nothing, Nothing)
                     p += 1
                  End If
               Loop Until id = ""
            End SyncLock

            reader.Close()
            instream.Close()

            ' Icon(Type, String) loads the CHANNEL.ICO resource embedded next to this type in its
            ' assembly.
            m_Icon = New Icon(Me.GetType, "CHANNEL.ICO")
            ' The catalogue node describes the channel with the parent's vendor and the protocols
            ' read above. GetData later takes the protocol list back from this object.
            m_CatalogueNode = New clsCatalogueNodeChannel(m_ChannelName, parentnode.CatalogueObject.Vendor, suppprots, m_ParentNode)

            'Add the Node to the global Cache
            PWDB.AddPersistentObject(Me)

            nodchan = Nothing

         End Using
      End Using

   End Sub

   'internal constructor to create a new channel node
   Friend Sub New(parentnode As IPACTwareProjectNode _
              , systemtag As String _
              , channelname As String _
              , suppprots As IPACTwareProtocolCollection _
              , singlechannelflag As Boolean _
              , channelvisible As Boolean _
              , forcechannelvisible As Boolean)
      m_Comment = ""
      m_CreationDate = Now
      m_ChangeDate = Now

      m_CallbackIntCol = New clsCollection
      m_CallbackCol = New clsCollection
      m_PersDataCol = New clsCollection
      m_ChildCol = New clsProjectNodeCollection
      m_ParentsCol = New clsProjectNodeCollection
      CType(m_ParentsCol, clsProjectNodeCollection).Add(parentnode, Nothing)
      If TypeOf (parentnode) Is clsProjectNode Then
         m_ParentNode = CType(parentnode, clsProjectNode)
      End If

      m_ChannelName = channelname
      m_SystemTag = systemtag

      m_Icon = New Icon(Me.GetType, "CHANNEL.ICO")
      m_CatalogueNode = New clsCatalogueNodeChannel(channelname, parentnode.CatalogueObject.Vendor, suppprots, Nothing)

      m_SingleChannelFlag = singlechannelflag
      m_VisibleFlag = channelvisible


      ' Unlike loading, there is no global creation default and no stored value. channelvisible is
      ' the starting point, and the rules below may still override it.
      If Not forcechannelvisible Then
         If m_SingleChannelFlag = True And m_VisibleFlag = False Then
            m_VisibleFlag = m_VisibleFlag Or PWDOInt.DisplaySingleChannel
         End If
         If m_ParentNode IsNot Nothing Then
            With CType(parentnode.CatalogueObject, clsCatalogueNode)
               Dim tmp As enumYesNoDynamic = .DtmBehavior.ChannelInitialVisible
               'DTMBEHAVIOR_CHILDRENFIRST_yes, DTMBEHAVIOR_CHILDRENFIRST_no, DTMBEHAVIOR_CHILDRENFIRST_dynamic
               If tmp = enumYesNoDynamic.Yes Then
                  m_VisibleFlag = True
               ElseIf tmp <> enumYesNoDynamic.NotSet Then
                  m_VisibleFlag = False
               End If
            End With
         End If
      End If

      'Add the Node to the global Cache
      PWDB.AddPersistentObject(Me)

   End Sub

   ''' <summary>
   ''' When disposing, the node leaves the PWDB cache and disposes its catalogue node. All
   ''' references are cleared in every case, so later calls see Nothing collections, and the
   ''' function returns True whatever happens.
   ''' </summary>
   Protected Overrides Function Dispose(disposing As Boolean) As Boolean
      'disposes a single object
      Dim retval As Boolean = False
      If disposing Then
         Try
            If PWDB IsNot Nothing Then PWDB.RemovePersistentObject(Me)
            If m_CatalogueNode IsNot Nothing Then CType(m_CatalogueNode, clsCatalogueNodeChannel).Dispose()
            retval = True
         Catch EXP As Exception
            Call ShowExeption(EXP, "")
         End Try
      End If

      m_CallbackIntCol = Nothing
      m_CallbackCol = Nothing
      m_PersDataCol = Nothing
      m_ChildCol = Nothing
      m_ParentsCol = Nothing
      m_CatalogueNode = Nothing
      m_Icon = Nothing
      m_ParentNode = Nothing
      retval = True
      Return retval
   End Function
#End Region

#Region " Friend Methods and Properties "

   Friend WriteOnly Property PropertyWindowId() As String
      Set(ByVal Value As String)
         m_PropertyWindowId = Value
      End Set
   End Property

   ''' <summary>
   ''' Closes the property window recorded in m_PropertyWindowId if it is still registered. The
   ''' result is always True.
   ''' </summary>
   Friend Function DeleteProjectNode() As Boolean
      Dim window As IPACTwareWindow

      'Try to get an instance of the Dialog
      If m_PropertyWindowId <> "" Then
         window = PWPOWindowCol.Item(m_PropertyWindowId)
         If window IsNot Nothing Then
            window.Unload()
         End If
      End If

      Return True
   End Function

   ''' <summary>
   ''' Runs only on the first call. Re-assigning the current state sends it through the ChangeState
   ''' setter, which promotes it to PERSISTENTMODIFIED. For example, from PERSISTENTLOADED the
   ''' setter stores PERSISTENTMODIFIED, updates ChangeDate and notifies the sinks, and later calls
   ''' return at once.
   ''' </summary>
   Friend Sub SetCommentChangeFlag()
      If m_CommentChanged Then Return
      m_CommentChanged = True
      Me.ChangeState = m_ChangeState
   End Sub

   ''' <summary>
   ''' Only stores the text. It neither sets m_CommentChanged nor changes the change state.
   ''' </summary>
   Friend WriteOnly Property Comment() As String
      Set(ByVal Value As String)
         If Value <> m_Comment Then
            m_Comment = Value
         End If
      End Set
   End Property

   ''' <summary>
   ''' While m_CommentChanged is set, the requested value is replaced by PERSISTENTMODIFIED. Only a
   ''' real change is stored and sent to the sinks, and ChangeDate is refreshed only for the two
   ''' modified states.
   ''' </summary>
   Friend WriteOnly Property ChangeState() As PACTwareEnumNodeChangeState
      Set(ByVal Value As PACTwareEnumNodeChangeState)
         Dim cb As IPACTwareProjectNodeEvents
         If m_CommentChanged Then
            Value = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
         End If
         If Value <> m_ChangeState Then
            m_ChangeState = Value
            If Value = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Or Value = PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTMODIFIED Then
               m_ChangeDate = Now
            End If
            For Each cb In m_CallbackCol
               cb.OnChangeState(Me, m_ChangeState)
            Next
         End If
      End Set
   End Property

#End Region

#Region " Methods and Properties IPACTwareProjectNode "
   ''' <summary>
   ''' Falls back to the base class name only if reading the field throws.
   ''' </summary>
   Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
      Get
         Try
            Return m_ChannelName
         Catch EXP As Exception
            Return MyBase.IPACTwareInfomation_Name
         End Try
      End Get
   End Property

   ''' <summary>
   ''' After Dispose, m_ChildCol is Nothing and the Add is skipped. The parent recomputes the
   ''' dynamic channel visibility whenever the children change.
   ''' </summary>
   Public Sub OnAddChild(ByVal node As IPACTwareProjectNode) Implements IPACTwareProjectNodeTopology.OnAddChild
      Call m_ChildCol?.Add(node, Nothing)

      Call m_ParentNode?.UpdateDynamicChannelVisibleState()

   End Sub

   Public Sub OnRemoveChild(ByVal node As IPACTwareProjectNode) Implements IPACTwareProjectNodeTopology.OnRemoveChild

      Call m_ChildCol?.Remove(node)

      Call m_ParentNode?.UpdateDynamicChannelVisibleState()

   End Sub

   ''' <summary>
   ''' Channels accept any child, and the same holds for removal below.
   ''' </summary>
   Public Function AddChildValid(ByVal node As IPACTwareCatalogueNode) As Boolean Implements IPACTwareProjectNodeTopology.AddChildValid
      Return True
   End Function

   Public Function RemoveChildValid(ByVal node As IPACTwareProjectNode) As Boolean Implements IPACTwareProjectNodeTopology.RemoveChildValid
      Return True
   End Function

   Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
      Get
         Return PWID.PACTwareEnumObjectTyp.ID_PWPROJECTNODE
      End Get
   End Property

   ''' <summary>
   ''' An empty system tag is replaced once by the base id and cached, so the id stays stable
   ''' afterwards. GetData writes this value as "Id".
   ''' </summary>
   Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
      Get
         If m_SystemTag = "" Then m_SystemTag = MyBase.IPACTwareDescriptor_id
         Return m_SystemTag
      End Get
   End Property

#Region " Event handling "

   ' register for node callbacks
   Public Function AddEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean Implements IPACTwareProjectNode.AddEventSink
      ' The sink must also implement IPACTwareDescriptor, whose id becomes the key. An exception
      ' from Add is ignored and the call still reports True. After Dispose the result is False.
      Dim retval As Boolean = False
      Dim key As IPACTwareDescriptor
      Try
         TraceIn(Nothing, Nothing)
         If IsDisposed() = False Then
            key = CType(sink, IPACTwareDescriptor)
            'hat temporär einen Bug, wenn über c abgefragt wird
            Try
               m_CallbackCol.Add(sink, key.id, Nothing, Nothing)
            Catch ex As Exception
            End Try
            retval = True
         End If
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   ' unregister for node callbacks
   Public Function RemoveEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean Implements IPACTwareProjectNode.RemoveEventSink
      ' Reports True when the collection is already gone after Dispose or when the removal
      ' succeeds. If Remove throws, the result is False.
      Dim retval As Boolean = False
      Dim key As IPACTwareDescriptor
      Try
         TraceIn(Nothing, Nothing)
         If m_CallbackCol Is Nothing Then
            retval = True
         Else
            key = CType(sink, IPACTwareDescriptor)
            Try
               m_CallbackCol.Remove(key.id)
               retval = True
            Catch ex As Exception
            End Try
         End If
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   ''' <summary>
   ''' Observers are not stored. Both observer methods return False.
   ''' </summary>
   Public Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean Implements IPACTwareProjectNode.AddObjectCallbackObserver
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   Public Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean Implements IPACTwareProjectNode.RemoveObjectCallbackObserver
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   'Returns the Catalognode
   Public ReadOnly Property CatalogueObject() As IPACTwareCatalogueNode Implements IPACTwareProjectNode.CatalogueObject
      Get
         Dim retval As IPACTwareCatalogueNode = Nothing
         Try
            TraceIn(Nothing, Nothing)
            retval = m_CatalogueNode
            TraceOut(Nothing, Nothing, Nothing)
         Catch EXP As Exception
            Call ShowExeption(EXP, "")
         End Try
         Return retval
      End Get
   End Property

   'Returns the Persistent data of an specified PWDescriptor
   Public Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String Implements IPACTwareProjectNode.GetPersistentData
      ' Returns "" when the node is disposed or when no set exists for the descriptor id. A
      ' failing lookup is caught and counts as missing.
      Dim retval As String = ""
      Dim dataset As clsDataSet = Nothing
      Try
         TraceIn(Nothing, Nothing)
         If IsDisposed() = False Then
            Try
               dataset = CType(m_PersDataCol.Item(Descriptor.id, Nothing), clsDataSet)
            Catch ex As Exception
            End Try
            If dataset IsNot Nothing Then
               retval = dataset.Data
            End If
         End If
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   'Sets the Persistent data to an specified PWDescriptor
   Public Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean Implements IPACTwareProjectNode.SetPersistentData
      ' Under the lock, a set with equal data is kept as it is. A differing set is removed and
      ' recreated, and an absent one is added. For example, storing "A" over "A" changes nothing,
      ' while storing "B" over "A" replaces the entry and triggers a project change.
      Dim retval As Boolean = False
      Dim dataset As clsDataSet
      Dim project As IPACTwareProject3

      Try
         TraceIn(Nothing, Nothing)
         If IsDisposed() = False Then
            SyncLock m_PersDataCol.SyncRoot
               dataset = CType(m_PersDataCol.Item(Descriptor.id, Nothing), clsDataSet)
               If dataset IsNot Nothing Then
                  If dataset.Data <> data Then
                     m_PersDataCol.Remove(Descriptor.id)
                     dataset = Nothing
                  End If
               End If
               If dataset Is Nothing Then
                  m_PersDataCol.Add(New clsDataSet(Descriptor.id, data), Descriptor.id, Nothing, Nothing)
               End If
            End SyncLock

            ' dataset is Nothing here only when a new set was written, so an unchanged value does
            ' not mark the project as changed.
            If dataset Is Nothing AndAlso TypeOf (PWBO.Project) Is IPACTwareProject3 Then
               project = CType(PWBO.Project, IPACTwareProject3)
               project.TriggerProjectChange()
            End If
            retval = True
         End If
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

#End Region


   Public ReadOnly Property Caption() As String Implements IPACTwareProjectNode.Caption
      Get
         Return m_ChannelName
      End Get
   End Property

   ' Returns the ChangeState
   Private ReadOnly Property IPACTwareProjectNode_ChangeState() As PACTwareEnumNodeChangeState Implements IPACTwareProjectNode.ChangeState
      Get
         Return m_ChangeState
      End Get
   End Property

   ' Returns a collection of all child channel nodes
   Public ReadOnly Property Childs() As IPACTwareProjectNodeCollection Implements IPACTwareProjectNode.Childs
      Get
         Return m_ChildCol
      End Get
   End Property

   ' Returns the print stream for the specified type
   Public Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareProjectNode.GetPrintStream
      Dim retval As String = ""
      Return retval
   End Function

   ' Returns the Icon of the node
   Public ReadOnly Property Icon() As System.Drawing.Icon Implements IPACTwareProjectNode.Icon
      Get
         ' Both constructors assign m_Icon, and Dispose clears m_Icon and m_CatalogueNode
         ' together, so after Dispose this returns Nothing.
         If m_Icon IsNot Nothing Then
            Return m_Icon
         ElseIf m_CatalogueNode IsNot Nothing Then
            Return m_CatalogueNode.Icon
         Else
            Return Nothing
         End If
      End Get
   End Property

   ' returns an non CLS Object for internal use only
   Public ReadOnly Property ObjectPointer() As Object Implements IPACTwareProjectNode.ObjectPointer
      Get
         Return Nothing
      End Get
   End Property

   Public Function GetObjectPointer() As Object Implements IPACTwareProjectNode.GetObjectPointer
      Return Nothing
   End Function

   Public Sub ReleaseObjectPointer() Implements IPACTwareProjectNode.ReleaseObjectPointer
      ' Handled in Wrapper
      ' Do Nothing 
   End Sub

   ' Returns the current OnlineState of the Node
   Public ReadOnly Property OnlineState() As PACTwareEnumNodeOnlineState Implements IPACTwareProjectNode.OnlineState
      Get
         ' The state comes from the first parent. It is UNKNOWN when the node is disposed, when
         ' there is no clsProjectNode parent, or when a loaded parent has no wrapper. It is
         ' NOCONNECTION when the parent is not loaded or the wrapper is not connected. Otherwise
         ' the wrapper's Online flag chooses CONNECTEDONLINE or CONNECTEDOFFLINE.
         Dim retwert As PACTwareEnumNodeOnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN
         Dim dtmw As clsFdtDtm
         Dim node As clsProjectNode = Nothing

         If IsDisposed() = False Then
            ' The collection is one-based, so item 1 is the parent added in the constructor.
            If m_ParentsCol.Count > 0 Then node = TryCast(m_ParentsCol.Item(1), clsProjectNode)

            If node IsNot Nothing Then
               If CType(node, IPACTwareProjectNode).Loaded Then
                  dtmw = node.DTMWrapper
                  If dtmw IsNot Nothing Then
                     If dtmw.Connected Then
                        If dtmw.Online Then
                           retwert = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE
                        Else
                           retwert = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE
                        End If
                     Else
                        retwert = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
                     End If
                  End If
               Else
                  retwert = PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
               End If
            End If
         End If
         Return retwert
      End Get
   End Property

   ' returns the Parents collection
   Public ReadOnly Property Parents() As IPACTwareProjectNodeCollection Implements IPACTwareProjectNode.Parents
      Get
         Return m_ParentsCol
      End Get
   End Property

   ' returns the TAGname of the node
   Public ReadOnly Property Tagname() As String Implements IPACTwareProjectNode.Tagname
      Get
         Return m_ChannelName
      End Get
   End Property

   ' returns the comment of the node
   Private ReadOnly Property IPACTwareProjectNode_Comment() As String Implements IPACTwareProjectNode.Comment
      Get
         Return m_Comment
      End Get
   End Property

   ' returns the DateTime of the last change
   Public ReadOnly Property ChangeDate() As Date Implements IPACTwareProjectNode.ChangeDate
      Get
         Return m_ChangeDate
      End Get
   End Property

   ' returns the DateTime of the creation
   Public ReadOnly Property CreationDate() As Date Implements IPACTwareProjectNode.CreationDate
      Get
         Return m_CreationDate
      End Get
   End Property

   ' Loads the node object
   Public Function ForceLoad() As Boolean Implements IPACTwareProjectNode.ForceLoad
      ' A channel has nothing to load, so ForceLoad and Loaded always report True.
      Dim retval As Boolean = True
      Return retval
   End Function

   ' Returns the load state of an node object
   Public ReadOnly Property Loaded() As Boolean Implements IPACTwareProjectNode.Loaded
      Get
         Return True
      End Get
   End Property

   ' returns the Type of the node
   Public ReadOnly Property Typ() As PACTwareEnumProjectNodeTyp Implements IPACTwareProjectNode.Typ
      Get
         Return PACTwareEnumProjectNodeTyp.ID_CHANNEL
      End Get
   End Property

   ' permits the setting of the Nodes visual state
   Public Property Visible() As Boolean Implements IPACTwareProjectNode.Visible
      Get
         Return m_VisibleFlag
      End Get
      Set(ByVal Value As Boolean)
         Dim cb As IPACTwareProjectNodeEvents
         Dim copycol As clsCollection
         Dim i As Long
         Try
            TraceIn(Nothing, Nothing)
            ' Sinks are notified only on a real change. The parent's SetCommentChangeFlag is then
            ' called, because the visibility is part of the persisted node data.
            If m_VisibleFlag <> Value Then
               m_VisibleFlag = Value
               ' Iterates a clone, so a sink that registers or unregisters during OnVisible does
               ' not change the collection being looped over.
               copycol = CType(m_CallbackCol.Clone(), clsCollection)
               For i = 1 To copycol.Count
                  cb = CType(copycol.Item(i, Nothing), IPACTwareProjectNodeEvents)
                  cb.OnVisible(Me, Value)
               Next
               If m_ParentNode IsNot Nothing Then m_ParentNode.SetCommentChangeFlag()
            End If
            TraceOut(Nothing, Nothing, Nothing)
         Catch EXP As Exception
            Call ShowExeption(EXP, "")
         End Try
      End Set
   End Property

   Public ReadOnly Property DeviceName As String Implements IPACTwareProjectNode.DeviceName
      Get
         Return m_ChannelName
      End Get
   End Property

   ''' <summary>
   ''' Raises OnSortKeyChanged on every assignment, even when the value is unchanged. The event args
   ''' are disposed once the handlers return.
   ''' </summary>
   Private Property SortKey As String Implements IPACTwareProjectNode.SortKey
      Get
         Return m_SortKey
      End Get
      Set(value As String)
         m_SortKey = value
         Using arg As New clsProjectNodeActionEventArgs(Me, True)
            RaiseEvent OnSortKeyChanged(Me, arg)
         End Using
      End Set
   End Property

   Public Property PrivateDialogsEnabled As Boolean Implements IPACTwareProjectNode.PrivateDialogsEnabled
      Get
         Return m_PrivateDialogsEnabled
      End Get
      Set(value As Boolean)
         ' Like SortKey, this raises its event on every assignment, whether or not the value
         ' changed.
         m_PrivateDialogsEnabled = value
         Using arg As New clsProjectNodeActionEventArgs(Me, True)
            RaiseEvent OnPrivateDialogsEnabledChanged(Me, arg)
         End Using
      End Set
   End Property

#Region " Kommando handling "
   ' stop any action on the node
   Public Function Cancel() As Boolean Implements IPACTwareProjectNodeInt.Cancel
      ' There is no running action to stop, so Cancel always succeeds.
      Dim retwert As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         retwert = True
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retwert
   End Function

   ' returns the requested Menu
   Public Function GetMenu(ByVal type As PACTwareEnumMenuTyp) As IPACTwareMenu Implements IPACTwareProjectNodeInt.GetMenu
      Dim retval As IPACTwareMenu = Nothing
      Try
         TraceIn(Nothing, Nothing)
         Select Case type
            Case PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN
               ' The parent is force-loaded first, because the menu comes from its DTM wrapper and
               ' is looked up by this channel's name. Menu types other than ID_MENU_DEVICE_MAIN
               ' return Nothing.
               If (Not m_ParentNode Is Nothing) AndAlso CType(m_ParentNode, IPACTwareProjectNode).ForceLoad Then
                  retval = m_ParentNode.DTMWrapper.GetStandardMenu(m_ChannelName)
               End If
         End Select
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

#End Region

#End Region

#Region " Methods and Properties IPACTwareProjectNodeInt "

   ' register for node callbacks
   Public Function IPACTwareProjectNodeInt_AddEventSink(ByVal sink As IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.AddEventSink
      ' Works like the public AddEventSink but checks for no disposal. The Boolean result is
      ' returned boxed as Object.
      Dim retval As Boolean = False
      Dim key As IPACTwareDescriptor

      Try
         TraceIn(Nothing, Nothing)
         key = CType(sink, IPACTwareDescriptor)
         'hat temporär einen Bug, wenn über c abgefragt wird
         Try
            m_CallbackIntCol.Add(sink, key.id, Nothing, Nothing)
         Catch ex As Exception
         End Try
         retval = True
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   ' unregister for node callbacks
   Public Function IPACTwareProjectNodeInt_RemoveEventSink(sink As IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.RemoveEventSink
      ' Returns False when the collection is gone or when Remove throws.
      Dim retval As Boolean = False
      Dim key As IPACTwareDescriptor
      Try
         TraceIn(Nothing, Nothing)
         If m_CallbackIntCol IsNot Nothing Then
            key = CType(sink, IPACTwareDescriptor)
            Try
               m_CallbackIntCol.Remove(key.id)
               retval = True
            Catch ex As Exception
            End Try
         End If
         TraceOut(Nothing, Nothing, Nothing)
      Catch exp As Exception
         Call ShowExeption(exp, "")
      End Try
      Return retval
   End Function

#End Region

#Region " Methods and Properties IPACTwareProjectNodeFunction "

   ' Connect the node to the instance 
   Public Function Connect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Connect
      ' A channel does not connect on its own, so Connect reports False. Disconnect, Download and
      ' Upload below return False as well.
      Dim retwert As Boolean = False
      Try
         TraceIn(Nothing, Nothing)

         retwert = False
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retwert
   End Function

   Public ReadOnly Property DeviceObject() As IPACTwareDevice Implements IPACTwareProjectNodeInt.DeviceObject
      Get
         ' Hands out the global device object PWDO, not a per-channel device.
         Return PWDO
      End Get
   End Property

   ' disconnects the node from the instance 
   Public Function Disconnect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Disconnect
      Dim retwert As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
         retwert = False
      End Try
      Return retwert
   End Function

   Public Function Download() As Boolean Implements IPACTwareProjectNodeInt.Download
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   Public Function Upload() As Boolean Implements IPACTwareProjectNodeInt.Upload
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   Public Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String _
                 Implements IPACTwareProjectNodeInt.StartApplication
      ' No application is started for a channel. The result is always "".
      Dim retval As String = ""
      Return retval
   End Function

   ' End of a download transaction
   Public Function EndProjectDownload() As Boolean Implements IPACTwareProjectNodeInt.EndProjectDownload
      ' The download transaction markers need no work here and always succeed.
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         retval = True
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   ' Begin of a download transaction
   Public Function StartProjectDownload() As Boolean Implements IPACTwareProjectNodeInt.StartProjectDownload
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         retval = True
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   Public Function TerminateApplication(ByVal refid As String) As Object Implements IPACTwareProjectNodeInt.TerminateApplication
      ' The Boolean False is returned boxed as Object, as in FunctionAvailable below.
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

   Public Function FunctionAvailable(ByVal typ As PACTwareEnumNodeFunction) As Object Implements IPACTwareProjectNodeInt.FunctionAvailable
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try

      Return retval

   End Function

#End Region

#Region " Methods and Properties IPACTwareControlInformation "
   ''' <summary>
   ''' typinfo is not consulted. Only typ selects the control.
   ''' </summary>
   Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
      Dim retval As String = ""
      Try
         TraceIn(Nothing, Nothing)

         Select Case typ
            ' PW_FRM_PROPERTIES maps to the properties control; every other type maps to the
            ' parameter control.
            Case PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, _
                 PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES
               retval = CCTRL_PROPERTIES
            Case Else
               retval = CCTRL_PARAMETER
         End Select
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
      Return retval
   End Function

#End Region

#Region " Methods and Properties IPACTwarePersistentData "
   'Changed flag 
   ReadOnly Property Changed() As Boolean Implements IPACTwarePersistentData.Changed
      Get
         ' Only PERSISTENTMODIFIED counts as changed. TRANSIENTMODIFIED does not.
         Return (m_ChangeState = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED)
      End Get
   End Property

   'Returns the Persistent Data of the node
   Function GetData() As String Implements IPACTwarePersistentData.GetData
      ' Writes the same keys that the loading constructor reads. Protocols and data sets are
      ' numbered gap-free from 1, so the reader's loops stop right after the last entry.
      Dim retval As String = ""
      Dim datensatz As clsDataSet
      Dim i As Long

      Try
         TraceIn(Nothing, Nothing)

         Using instream As New IO.MemoryStream
            Using writer As New Resources.PWDataWriter(instream, "NODE", CAKTVERSION)

               writer.AddData("NodeType", CNODETYPE_CHANNEL)
               writer.AddData("Version", CAKTVERSION)

               writer.AddData("Name", m_ChannelName)
               writer.AddData("Id", CType(Me, IPACTwareDescriptor).id)
               writer.AddData("SingleChannel", m_SingleChannelFlag)
               writer.AddData("Visible", m_VisibleFlag)
               writer.AddData("ChangeDate", m_ChangeDate)
               writer.AddData("CreationDate", m_CreationDate)
               writer.AddData("Comment", m_Comment)

               ' The protocol list is read back from the catalogue node, which therefore must
               ' still exist. The "Protocoll" spelling must match the keys the constructor reads.
               For i = 1 To CType(m_CatalogueNode, clsCatalogueNodeChannel).SupportedProtocolsDirectAccessor.Count()
                  With CType(m_CatalogueNode, clsCatalogueNodeChannel).SupportedProtocolsDirectAccessor.Item(i)
                     writer.AddData("Protocoll" & Trim(Str(i)), .Name)
                     writer.AddData("ProtocollId" & Trim(Str(i)), .id)
                  End With
               Next

               ' Serialized under the same lock that SetPersistentData uses, so no set is replaced
               ' while the pairs are being written.
               SyncLock m_PersDataCol.SyncRoot
                  For i = 1 To m_PersDataCol.Count
                     datensatz = CType(m_PersDataCol.Item(i, Nothing), clsDataSet)
                     writer.AddData("DataId" & Trim(Str(i)), datensatz.Key)
                     writer.AddData("Data" & Trim(Str(i)), datensatz.Data)
                  Next
               End SyncLock

               ' The writer is closed before the stream is read, so whatever it emits on close
               ' ends up in the returned text.
               writer.Close()
               ' The flag is cleared before the state is set. Otherwise the ChangeState setter
               ' would turn PERSISTENTLOADED back into PERSISTENTMODIFIED.
               m_CommentChanged = False

               Me.ChangeState = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED

               retval = Text.Encoding.UTF8.GetString(instream.ToArray)
            End Using
         End Using

         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try

      Return retval
   End Function

   'Locks the data access
   Function LockData() As Boolean Implements IPACTwarePersistentData.LockData
      ' There is no lock to take, so LockData always reports True.
      Dim retval As Boolean = False
      Try
         TraceIn(Nothing, Nothing)
         retval = True
         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try

      Return retval
   End Function

   Public ReadOnly Property ParentNode() As IPACTwareDescriptor Implements IPACTwarePersistentData.ParentNode
      Get
         ' Returns the first parent, or the device object PWDO when the node has none.
         If m_ParentsCol.Count = 0 Then
            Return CType(PWDO, IPACTwareDescriptor)
         Else
            Return CType(m_ParentsCol.Item(1), IPACTwareDescriptor)
         End If
      End Get
   End Property

   ''' <summary>
   ''' Incoming data is not applied here. A channel's state is restored only through the loading
   ''' constructor.
   ''' </summary>
   Sub SetData(ByVal data As String) Implements IPACTwarePersistentData.SetData
      Try
         TraceIn(Nothing, Nothing)

         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
   End Sub


   'Unlocks the data access
   Function UnlockData() As Boolean Implements IPACTwarePersistentData.UnlockData
      ' No return value is assigned, so the function yields the Boolean default False.
      Try
         TraceIn(Nothing, Nothing)

         TraceOut(Nothing, Nothing, Nothing)
      Catch EXP As Exception
         Call ShowExeption(EXP, "")
      End Try
   End Function

#End Region

End Class
