' Hosts FDT DTMs as a device module for the kernel passed to Initialise. The class creates,
' deletes, moves and pastes project nodes and channel nodes, and reports each of these actions to
' two lists of event sinks. Initialise sets the module globals, the threading mode and the
' registry-driven load limits. OnSetParameter then chooses which load limits apply. During a
' project load, StartAction forces DTMs to load, and DoGarbageCollection unloads DTMs from the
' node stack when it grows past MaxNodes. Work is passed to other threads through synchronizers
' and through a hidden GUI form, and Terminate tears all of this down in the reverse order.
Option Explicit On

Imports PWUtil4
Imports PWUtil4.Resources
Imports PWID
Imports PWFdtConnector
Imports System.IO
Imports System.Security.AccessControl

''' <summary>
''' FDT DTM Host
''' </summary>
Partial Public Class clsPWDO
    Inherits clsPWBase
    Implements IPACTwareControlInformation, IPACTwareDevice, IPACTwareDevice2, IPACTwareDeviceInt, IPACTwareDeviceInt2, _
               IPACTwareLogEvents3, IPACTwareAsyncActionProvider, IPACTwareProgramParameterEvents, IPACTwareActionEvents2

    ''' <summary>
    ''' Language description file name that Initialise passes to clsLanguage.
    ''' </summary>
    Private Const LANGDESFILE As String = "PWFDTLNG"
    ''' <summary>
    ''' Registry value suffix for the node limits used when DTM memory management is off; the limits
    ''' are read as "MinNodesNONE" and "MaxNodesNONE".
    ''' </summary>
    Private Const CMEM_NONE As String = "NONE"
    ''' <summary>
    ''' Registry value suffix for the node limits used when DTM memory management is on; the limits
    ''' are read as "MinNodesNORMAL" and "MaxNodesNORMAL".
    ''' </summary>
    Private Const CMEM_NORMAL As String = "NORMAL"
    ''' <summary>
    ''' Control name that GetUserInterfaceProgId returns when the kernel asks which control to use
    ''' for channel selection.
    ''' </summary>
    Private Const CCTRL_CHANNELSELECT As String = "ctrlChannelSelection"

    ''' <summary>
    ''' Define clipboard state for a new creates node.
    ''' </summary>
    Public Enum CLIPBOARDFLAG
        ''' <summary>
        ''' Node is not in Clipboard state
        ''' </summary>
        NONE = 0
        ''' <summary>
        ''' Node is a ClipboardRootNode
        ''' </summary>
        ROOTNODE = 1
        ''' <summary>
        ''' Node is a ClipBoard ChildNode
        ''' </summary>
        CHILDNODE = 2
    End Enum

    ''' <summary>
    ''' Sinks for IPACTwareDeviceEvents, keyed by the descriptor id of each sink. These sinks are
    ''' told only about successful actions.
    ''' </summary>
    Private m_CallbackCol As clsCollection
    ''' <summary>
    ''' Sinks for IPACTwareDeviceEvents2, keyed by descriptor id. These sinks are told about every
    ''' action, together with its success flag.
    ''' </summary>
    Private m_CallbackCol2 As clsCollection

    ''' <summary>
    ''' The thread that constructed this object. SetCursor treats it as the GUI thread.
    ''' </summary>
    Private m_Thread As Threading.Thread
    Private m_Synchronizer As clsSynchronizer
    ''' <summary>
    ''' Created on first use through CreateDTMSynchronizer and disposed by Terminate or Dispose.
    ''' </summary>
    Private m_CreateDtmSynchronizer As clsSynchronizer = Nothing
    ''' <summary>
    ''' One of CTHREAD_NONE, CTHREAD_SINGLE or CTHREAD_MULTI, taken from the "Threading" registry
    ''' value in Initialise.
    ''' </summary>
    Private m_ThreadMode As Integer
    ''' <summary>
    ''' Every synchronizer created by NewSynchronizer, kept here so that Terminate can dispose each
    ''' one that is still left.
    ''' </summary>
    Private m_SynchronizerCol As clsCollection
    ''' <summary>
    ''' Synchronizers marked for disposal. DiscardSynchronizers removes each one once its thread is
    ''' idle or absent.
    ''' </summary>
    Private m_DelSynchronizerCol As clsCollection
    Private m_DtmFactory As PACTwareHelper.clsDtmFactory
    Private m_CreateFDTContainerDelegate As CreateFDTContainerDelegate

    ''' <summary>
    ''' 1-based index into the channel list, written by the channel selection control. The value -1
    ''' means no choice has been made yet.
    ''' </summary>
    Private m_SelectedChannel As Integer
    ''' <summary>
    ''' Captions of the candidate channel nodes, which the channel selection control shows. This
    ''' list is rebuilt for each selection.
    ''' </summary>
    Private m_SelectChannelCol As clsCollection
    Private m_SelectChannelDeviceNameCol As clsCollection

    Private m_ChannelVisibleOnCreation As Boolean
    Private m_DisplaySingleChannel As Boolean
    Private m_NewProjectNodeList As List(Of IPACTwareProjectNode)
    Private m_NewProjectNodeChildsAvailable As Boolean
    Private m_MinNodes As Integer
    Private m_MaxNodes As Integer
    ''' <summary>
    ''' Index 0 holds the limit for the NONE registry suffix and index 1 the limit for NORMAL.
    ''' OnSetParameter copies one of the two into m_MaxNodes.
    ''' </summary>
    Private m_MaxNodesDef(2) As Integer
    Private m_MinNodesDef(2) As Integer
    ''' <summary>
    ''' Set in Initialise from "DisplayLoadState"; only the value YES, in any case, turns it on.
    ''' </summary>
    Private m_DisplayLoadState As Boolean
    Private m_LoadDTMOnConnect As Boolean
    ''' <summary>
    ''' Project nodes that have a DTM, used by DoGarbageCollection. All access goes through
    ''' m_NodeStackLock.
    ''' </summary>
    Private m_NodeStack As clsProjectNodeCollection
    ''' <summary>
    ''' Guards m_NodeStack, because nodes are added and removed from more than one thread.
    ''' </summary>
    Private m_NodeStackLock As New Object()

    ''' <summary>
    ''' Hidden form through which calls from other threads are marshalled onto the GUI thread.
    ''' </summary>
    Private m_FrmGuiThreadAction As frmGuiThreadAction


    ''' <summary>
    ''' Set by CancelAction and checked after each node that StartAction loads.
    ''' </summary>
    Private m_ActionCancel As Boolean
    ''' <summary>
    ''' When True, the next StartAction loads every node whatever the limits are. StartAction resets
    ''' it to False, so it applies to a single load only.
    ''' </summary>
    Private m_DisableMemoryManagementForLoad As Boolean = False

    ''' <summary>
    ''' Created on the first read of StaHelper.
    ''' </summary>
    Private m_StaHelper As Interop.PWDOSTAHelper40.ISTAHelper = Nothing
    Private m_StaHelperInitialized As Boolean = False
    ''' <summary>
    ''' True from BeforeNewProject until OnNewProject or OnOpenProject.
    ''' </summary>
    Private m_ProjectShutDownActive As Boolean = False

    ''' <summary>
    ''' Taken from the program parameters in OnSetParameter and passed to clsCreateCatalogueHelper
    ''' when the catalogue is built.
    ''' </summary>
    Private m_UseExternalCatalogScanner As Boolean = False

    ''' <summary>
    ''' True only while CreateNodeFromClipboardBlob is running.
    ''' </summary>
    Private m_CreateNodeFromClipboardActive As Boolean = False

    ''' <summary>
    ''' Raised by OnCreationState with cancel set to True. A handler clears cancel to let the
    ''' creation go on.
    ''' </summary>
    Friend Event CreationState(ByRef cancel As Boolean)

    ''' <summary>
    ''' Raised once per exchange, when the action reaches a terminal state (see
    ''' ExchangeDevice_StateChanged).
    ''' </summary>
    Public Event OnExchangeProjectNode As PWID.OnExchangeProjectNodeEventHandler Implements PWID.IPACTwareDevice.OnExchangeProjectNode


    ''' <summary>
    ''' Version 2 sinks are told first and always get the success flag; version 1 sinks hear only
    ''' about successful deletes. For a failed delete, only m_CallbackCol2 is called.
    ''' </summary>
    Friend Sub DoOnDeleteNodeCallback(ByVal node As IPACTwareProjectNode, ByVal success As Boolean)
        Dim obj As Object

        If Not m_CallbackCol2 Is Nothing Then
            For Each obj In m_CallbackCol2
                CType(obj, IPACTwareDeviceEvents2).OnDeleteNode(node, success)
            Next
        End If
        If success And Not m_CallbackCol Is Nothing Then
            For Each obj In m_CallbackCol
                CType(obj, IPACTwareDeviceEvents).OnDeleteNode(node)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The order is the reverse of the delete callback: version 1 sinks first, and only on success,
    ''' then version 2 sinks with the flag.
    ''' </summary>
    Friend Sub DoOnCreateNodeCallback(ByVal parent As IPACTwareProjectNode, ByVal node As IPACTwareProjectNode, _
                                      ByVal success As Boolean)
        Dim obj As Object

        If success And Not m_CallbackCol Is Nothing Then
            For Each obj In m_CallbackCol
                CType(obj, IPACTwareDeviceEvents).OnCreateNode(node)
            Next
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each obj In m_CallbackCol2
                CType(obj, IPACTwareDeviceEvents2).OnCreateNode(parent, node, success)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Version 1 sinks get the move only when it succeeded; version 2 sinks always get it together
    ''' with both parents and the flag.
    ''' </summary>
    Friend Sub DoOnMoveNodeCallback(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, _
                                    ByVal oldparentnode As IPACTwareProjectNode, ByVal success As Boolean)
        Dim obj As Object

        If success And Not m_CallbackCol Is Nothing Then
            For Each obj In m_CallbackCol
                CType(obj, IPACTwareDeviceEvents).OnMoveNode(node, newparentnode, oldparentnode)
            Next
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each obj In m_CallbackCol2
                CType(obj, IPACTwareDeviceEvents2).OnMoveNode(node, newparentnode, oldparentnode, success)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Version 1 sinks get the collection only on success; version 2 sinks always get it with the
    ''' flag.
    ''' </summary>
    Friend Sub DoOnGetCatalogueNodesCallback(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal success As Boolean)
        Dim obj As Object

        If success And Not m_CallbackCol Is Nothing Then
            For Each obj In m_CallbackCol
                CType(obj, IPACTwareDeviceEvents).OnGetCatalogueNodes(nodes)
            Next
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each obj In m_CallbackCol2
                CType(obj, IPACTwareDeviceEvents2).OnGetCatalogueNodes(nodes, success)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each new synchronizer is registered for disposal at Terminate. Creating one is also used as
    ''' a chance to clear synchronizers that were marked earlier.
    ''' </summary>
    Friend Function NewSynchronizer(ByVal name As String) As clsSynchronizer
        Dim synchronizer As clsSynchronizer

        synchronizer = New clsSynchronizer(name)
        m_SynchronizerCol.Add(synchronizer)
        DiscardSynchronizers()

        Return synchronizer
    End Function

    ''' <summary>
    ''' Marking applies only in CTHREAD_MULTI mode. In any other mode the call does nothing, and the
    ''' synchronizer stays in m_SynchronizerCol until Terminate disposes it.
    ''' </summary>
    Friend Sub MarkSynchronizerAsDisposable(ByVal cls As clsSynchronizer)
        If m_ThreadMode <> CTHREAD_MULTI Then Exit Sub
        If Not cls Is Nothing Then
            m_DelSynchronizerCol.Add(cls)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing without posting anything once this object is disposed. Otherwise the form
    ''' runs the delegate on the GUI thread and this call does not wait for it.
    ''' </summary>
    Friend Function GuiThreadBeginInvoke(ByVal dlgt As System.Delegate, ByVal ParamArray args() As Object) As System.IAsyncResult
        If IsDisposed Then Return Nothing
        Return m_FrmGuiThreadAction.GuiThreadBeginInvoke(dlgt, args)
    End Function

    ''' <summary>
    ''' Like GuiThreadBeginInvoke, but it waits and returns the result of the delegate. It returns
    ''' Nothing once this object is disposed.
    ''' </summary>
    Friend Function GuiThreadInvoke(ByVal dlgt As System.Delegate, ByVal ParamArray args() As Object) As Object
        If IsDisposed Then Return Nothing
        Return m_FrmGuiThreadAction.GuiThreadInvoke(dlgt, args)
    End Function

    ''' <summary>
    ''' Registers a node whose DTM DoGarbageCollection may later unload.
    ''' </summary>
    Friend Sub StackAddNode(ByVal node As IPACTwareProjectNode)
        SyncLock m_NodeStackLock
            m_NodeStack.Add(node, 1)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a node that is not on the stack throws inside the collection. That exception is
    ''' swallowed, so repeated or stray removals are harmless.
    ''' </summary>
    Friend Sub StackRemoveNode(ByVal node As IPACTwareProjectNode)
        SyncLock m_NodeStackLock
            Try
                m_NodeStack.Remove(node)
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unloads node DTMs until the stack holds at most m_MaxNodes. Items are tried from the highest
    ''' index down, and callingprojnode is always skipped. Example: with m_MaxNodes = 10 and 13
    ''' nodes, items 13, 12, 11 and so on are tried until three unloads succeed. Nodes that refuse
    ''' to unload do not count toward the three.
    ''' </summary>
    Friend Sub DoGarbageCollection(Optional ByVal callingprojnode As IPACTwareProjectNode = Nothing)
        ' A re-entrance guard, shared by all calls. A nested call made while unloading returns at
        ' once instead of starting a second pass.
        Static entered As Boolean = False
        Dim ix As Integer
        Dim nodecol As clsProjectNodeCollection
        Dim projnod As clsProjectNode
        Dim cnt As Integer

        If entered Then Exit Sub
        entered = True
        Try
            ' A value of 0 or -1 means no limit, so nothing is ever unloaded.
            If m_MaxNodes > 0 Then
                nodecol = New clsProjectNodeCollection
                ' The stack is copied under the lock and the copy is walked without it. This way,
                ' StackRemoveNode and other threads can change the real stack during the unloads.
                SyncLock m_NodeStackLock
                    cnt = CType(m_NodeStack, IPACTwareProjectNodeCollection).Count
                    If cnt > m_MaxNodes Then
                        For ix = 1 To CType(m_NodeStack, IPACTwareProjectNodeCollection).Count
                            nodecol.Add(CType(m_NodeStack, IPACTwareProjectNodeCollection).Item(ix), Nothing)
                        Next
                    End If
                End SyncLock

                If cnt > m_MaxNodes Then
                    ' cnt starts at the size of the snapshot and falls by one for each node whose
                    ' DTM was removed, so the loop stops as soon as the limit is reached.
                    For ix = cnt To 1 Step -1
                        projnod = CType(CType(nodecol, IPACTwareProjectNodeCollection).Item(ix), clsProjectNode)
                        If projnod IsNot callingprojnode AndAlso projnod.GarbageCollectDeleteNodeDtm(callingprojnode) Then
                            StackRemoveNode(projnod)
                            cnt -= 1
                        End If
                        If cnt <= m_MaxNodes Then
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        ' Reached after both success and a caught exception, so the guard is always released.
        entered = False
    End Sub


    ''' <summary>
    ''' Only channel nodes will be deleted
    ''' </summary>
    Friend Function DeleteChannelNode(ByVal node As IPACTwareProjectNode) As Boolean
        Dim res As Boolean = False
        Dim parentnode As IPACTwareProjectNode
        Dim topology As IPACTwareProjectNodeTopology

        ' Takes the first parent as the owner. The channel is detached from it before deletion and
        ' stays detached even if DeleteProjectNode returns False.
        parentnode = node.Parents.Item(1)
        If Not parentnode Is Nothing Then
            topology = CType(parentnode, IPACTwareProjectNodeTopology)
            topology.OnRemoveChild(node)
        End If

        ' The node is disposed and announced only after a successful delete. After a failure, no
        ' callback is sent at all.
        res = CType(node, clsProjectNodeChannel).DeleteProjectNode()
        If res = True Then
            CType(node, clsProjectNodeChannel).Dispose()
            DoOnDeleteNodeCallback(node, True)
        End If
        Return res
    End Function

    ''' <summary>
    ''' With no handler attached, cancel stays True and the caller sees True.
    ''' </summary>
    Friend Function OnCreationState() As Boolean
        Dim cancel As Boolean = True

        RaiseEvent CreationState(cancel)

        Return cancel
    End Function

    Private Sub SetSystemCursor(ByVal newcursor As System.Windows.Forms.Cursor)
        System.Windows.Forms.Cursor.Current = newcursor
    End Sub

    ''' <summary>
    ''' Returns the cursor that was in force before the change. From a thread other than m_Thread,
    ''' the change is posted to the GUI thread, so it may not yet have happened when the old cursor
    ''' is returned.
    ''' </summary>
    Friend Function SetCursor(ByVal newcursor As System.Windows.Forms.Cursor) As System.Windows.Forms.Cursor
        Dim oldCursor As System.Windows.Forms.Cursor

        oldCursor = System.Windows.Forms.Cursor.Current
        If Thread Is Threading.Thread.CurrentThread Then
            SetSystemCursor(newcursor)
        Else
            GuiThreadBeginInvoke(New SetSystemCursorDelegate(AddressOf SetSystemCursor), New Object() {newcursor})
        End If

        Return oldCursor
    End Function

    Friend ReadOnly Property CreateNodeFromClipboardActive() As Boolean
        Get
            Return m_CreateNodeFromClipboardActive
        End Get
    End Property

    Friend WriteOnly Property DisableMemoryManagementForLoad() As Boolean
        Set(value As Boolean)
            m_DisableMemoryManagementForLoad = value
        End Set
    End Property


    Friend ReadOnly Property Thread() As System.Threading.Thread
        Get
            Return m_Thread
        End Get
    End Property

    Friend ReadOnly Property LoadDTMOnConnect() As Boolean
        Get
            Return m_LoadDTMOnConnect
        End Get
    End Property

    Friend ReadOnly Property DisplayLoadState() As Boolean
        Get
            Return m_DisplayLoadState
        End Get
    End Property

    ''' <summary>
    ''' Returns a snapshot taken under the list lock, so callers can enumerate it while CreateNode
    ''' adds or removes entries.
    ''' </summary>
    Friend ReadOnly Property NewCreatedNodeList() As ObjectModel.ReadOnlyCollection(Of IPACTwareProjectNode)
        Get
            Dim nlist As List(Of IPACTwareProjectNode)

            SyncLock m_NewProjectNodeList
                nlist = New List(Of IPACTwareProjectNode)(m_NewProjectNodeList)
            End SyncLock

            Return nlist.AsReadOnly()
        End Get
    End Property

    Friend Property NewNodeChildsAvailable() As Boolean
        Get
            Return m_NewProjectNodeChildsAvailable
        End Get
        Set(value As Boolean)
            m_NewProjectNodeChildsAvailable = value
        End Set
    End Property

    Friend WriteOnly Property SelectedChannel() As Integer
        Set(value As Integer)
            m_SelectedChannel = value
        End Set
    End Property

    Friend ReadOnly Property SelectChannelCol() As clsCollection
        Get
            Return m_SelectChannelCol
        End Get
    End Property

    Friend ReadOnly Property SelectChannelDeviceNameCol() As clsCollection
        Get
            Return m_SelectChannelDeviceNameCol
        End Get
    End Property

    Friend ReadOnly Property MinNodes() As Integer
        Get
            Return m_MinNodes
        End Get
    End Property

    Friend ReadOnly Property MaxNodes() As Integer
        Get
            Return m_MaxNodes
        End Get
    End Property

    Friend ReadOnly Property DisplaySingleChannel() As Boolean
        Get
            Return m_DisplaySingleChannel
        End Get
    End Property

    Friend ReadOnly Property ChannelVisibleOnCreation() As Boolean
        Get
            Return m_ChannelVisibleOnCreation
        End Get
    End Property

    Friend ReadOnly Property ThreadMode() As Integer
        Get
            Return m_ThreadMode
        End Get
    End Property

    ''' <summary>
    ''' Created lazily. The initialized flag is set before construction, so if construction throws,
    ''' the error is shown once and every later read returns Nothing without trying again.
    ''' </summary>
    Friend ReadOnly Property StaHelper() As Interop.PWDOSTAHelper40.ISTAHelper
        Get
            Dim retObj As Interop.PWDOSTAHelper40.ISTAHelper = Nothing
            Try

                If Not m_StaHelperInitialized Then
                    m_StaHelperInitialized = True
                    m_StaHelper = New Interop.PWDOSTAHelper40.clsSTAHelper
                End If
                retObj = m_StaHelper
            Catch ex As Exception
                ShowExeption(ex)
            End Try
            Return retObj
        End Get
    End Property

    Friend ReadOnly Property Synchronizer() As clsSynchronizer
        Get
            Return m_Synchronizer
        End Get
    End Property

    ''' <summary>
    ''' Created lazily under a fixed name. After disposal this returns the existing instance or
    ''' Nothing, and never creates a new one.
    ''' </summary>
    Friend ReadOnly Property CreateDTMSynchronizer() As clsSynchronizer
        Get
            If (Not IsDisposed) AndAlso m_CreateDtmSynchronizer Is Nothing Then
                m_CreateDtmSynchronizer = New clsSynchronizer("PWDO_FDT CreateDTMSynchronizer")
            End If
            Return m_CreateDtmSynchronizer
        End Get
    End Property

    Friend ReadOnly Property ProjectShutdownActive() As Boolean
        Get
            Return m_ProjectShutDownActive
        End Get
    End Property

    ''' <summary>
    ''' Reads MinNodes&lt;name&gt; and MaxNodes&lt;name&gt; from the module's machine registry key.
    ''' -1 stands for "no limit". Example: Min 5 and Max 3 become Min 5 and Max 5. Min 5 with no Max
    ''' gives Min 5 and Max -1, because an unlimited maximum is never raised.
    ''' </summary>
    Private Sub GetDynamicLoadParameter(ByVal name As String, ByRef minnodes As Integer, ByRef maxnodes As Integer)
        Dim basepath As String
        Const PATH_PWDO_FDT As String = "\PWDO\"

        basepath = modGlobalVariables.PACTware.LocalMachineRegistryPath
        minnodes = -1
        maxnodes = -1
        Try
            minnodes = CInt(Val(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, basepath & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, _
                                          "MinNodes" & name, "-1")))
        Catch
        End Try
        ' A missing value or a failed read leaves -1. A zero or non-numeric entry gives 0
        ' through Val, and 0 is stored as -1 as well.
        If minnodes = 0 Then
            minnodes = -1
        End If
        Try
            maxnodes = CInt(Val(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, basepath & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, _
                                          "MaxNodes" & name, "-1")))
        Catch
        End Try
        If maxnodes = 0 Then
            maxnodes = -1
        End If
        ' Keeps a real maximum from being smaller than the minimum; an unlimited maximum (-1) is
        ' left as it is.
        If (minnodes > maxnodes) And (maxnodes >= 0) Then
            maxnodes = minnodes
        End If
        ShowData(PROT_INFO, "Dynamicloadparameter: " & name & " MinNodes=" & minnodes.ToString() & _
                    " MaxNodes=" & maxnodes.ToString())
    End Sub

    ''' <summary>
    ''' A marked synchronizer is disposed only when it has no thread or its thread is in
    ''' WaitSleepJoin, that is, blocked and not running work. Busy ones stay marked and are tried
    ''' again on the next call.
    ''' </summary>
    Private Sub DiscardSynchronizers()
        Dim inx As Integer
        Dim inx2 As Integer
        Dim cls As clsSynchronizer
        Dim discard As Boolean

        ' Walks backwards so that removing entry inx leaves the indices of the entries not yet
        ' visited unchanged.
        For inx = m_DelSynchronizerCol.Count To 1 Step -1
            cls = CType(m_DelSynchronizerCol.Item(inx), clsSynchronizer)
            If Not cls Is Nothing Then
                discard = True
                ' A synchronizer with no thread is discarded straight away.
                If Not cls.Thread Is Nothing Then
                    discard = (cls.Thread.ThreadState = Threading.ThreadState.WaitSleepJoin)
                End If
                If discard Then
                    ' Also drops the synchronizer from the master list, so that Terminate does not
                    ' dispose it a second time.
                    For inx2 = 1 To m_SynchronizerCol.Count
                        If cls Is m_SynchronizerCol.Item(inx2) Then
                            m_SynchronizerCol.Remove(inx2)
                            Exit For
                        End If
                    Next
                    cls.Dispose()
                    m_DelSynchronizerCol.Remove(inx)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Run directly or on the main synchronizer, depending on the thread mode, so the factory and
    ''' container are created on the thread that will use them.
    ''' </summary>
    Private Sub CreateFDTContainer()
        m_DtmFactory = New PACTwareHelper.clsDtmFactory  'initialize fdt kernel. 

        FDTContainer = New clsFDTContainer  ' initialize FDTContainer class

        ' Takes on the kernel language; the Language setter then relabels every node.
        Language = PWBO.Language
    End Sub

    ''' <summary>
    ''' Deletes given node depending in NodeType
    ''' </summary>
    ''' <param name="node">Node of ProjectNodeCollection</param>
    ''' <returns>true if delete was successfull</returns>
    Friend Function DeleteNode(ByVal node As IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean
        Dim res As Boolean = False

        ' Each delete is also used as a chance to dispose idle synchronizers.
        DiscardSynchronizers()

        ' Device nodes handle their own deletion, including deletepermanent. Any other node type
        ' is treated as a channel node.
        If TypeOf node Is clsProjectNode Then
            res = CType(node, clsProjectNode).DeleteProjectNode(deletepermanent)
        Else
            res = DeleteChannelNode(node)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Walks the whole project and relabels only device nodes, then updates the shared FDT strings.
    ''' </summary>
    Private Sub SetLanguage()
        Dim Name As String
        Dim prjcol As IPACTwareProjectNodeCollection
        Dim prjnode As IPACTwareProjectNode
        Dim ix As Integer

        Name = TypeName(Me)
        If Not PWBO.Project() Is Nothing Then
            prjcol = PWBO.Project.Collection
            For ix = 1 To prjcol.Count
                prjnode = prjcol.Item(ix)
                If TypeOf prjnode Is clsProjectNode Then
                    CType(prjnode, clsProjectNode).SetLanguage()
                End If
            Next
        End If

        modFDT12Utils.SetLanguage()
    End Sub

    ''' <summary>
    ''' Allowed when the node to be created needs at least one protocol that the parent supports.
    ''' Example: the parent supports {A, B} and the node requires {C, B}, so it is allowed through
    ''' B. Under a parent, a node with no required protocols is refused. At the root, only such a
    ''' node is allowed.
    ''' </summary>
    Private Function IsCreateAllowed(ByRef oParent As IPACTwareProjectNode, _
                                     ByRef oCatalogueNode As IPACTwareCatalogueNode, _
                                     ByRef oClipboard As IPACTwareProjectNode) As Boolean
        Dim isallowed As Boolean
        Dim rix As Long
        Dim dix As Long
        Dim protocol As IPACTwareProtocol
        Dim catprotocol As IPACTwareProtocol

        isallowed = True
        ' A paste that has no catalogue node uses the clipboard's node. Because the parameter is
        ' ByRef, the caller's variable is replaced as well.
        If oCatalogueNode Is Nothing AndAlso oClipboard IsNot Nothing Then oCatalogueNode = oClipboard.CatalogueObject

        If (oCatalogueNode Is Nothing) And (oClipboard Is Nothing) Then
            isallowed = False

        ElseIf oParent Is Nothing Then
            ' A node that would be created at the root must not require any protocol.
            If oCatalogueNode.RequiredProtocols.Count > 0 Then
                isallowed = False
            End If
        Else
            ' Starts out refused and is set to True only by a match found in the nested search.
            isallowed = False
            ' Stops at the first required protocol that matches any protocol the parent supports.
            For rix = 1 To oCatalogueNode.RequiredProtocols.Count
                protocol = oCatalogueNode.RequiredProtocols.Item(rix)

                For dix = 1 To oParent.CatalogueObject.SupportedProtocols.Count
                    catprotocol = oParent.CatalogueObject.SupportedProtocols.Item(dix)
                    If catprotocol.Id = protocol.Id Then
                        isallowed = True
                        Exit For
                    End If
                Next
                If isallowed Then Exit For
            Next
        End If

        Return isallowed
    End Function


    ''' <summary>
    ''' Builds a channel node from persisted data and links it to the parent. It always reports
    ''' success to the sinks and to the caller.
    ''' </summary>
    Private Function CreateChannel(ByVal parentnode As IPACTwareProjectNode, ByVal systemtag As String, _
                      ByVal sPersistencyData As String) As Boolean
        Dim projnode As clsProjectNodeChannel
        Dim parenttopology As IPACTwareProjectNodeTopology
        Dim res As Boolean = False

        projnode = Nothing
        projnode = New clsProjectNodeChannel(parentnode, systemtag, sPersistencyData)
        If Not parentnode Is Nothing Then
            parenttopology = CType(parentnode, IPACTwareProjectNodeTopology)
            parenttopology.OnAddChild(projnode)
        End If
        DoOnCreateNodeCallback(parentnode, projnode, True)
        res = True
        Return res
    End Function

    ''' <summary>
    ''' Creates a device node below parentnode: a new one (isnew), or one from the data of a saved
    ''' project or of the clipboard. A new or pasted device added to a device node with channels goes below
    ''' the channel node that supports its protocol; when several do, the user chooses one
    ''' ("##SELECTCHANNEL##"). The node is in the list of new nodes until the kernel has taken it;
    ''' a new node's DTM is created at once.
    ''' </summary>
    Private Function CreateNode(ByVal parentnode As IPACTwareProjectNode, ByVal catnode As IPACTwareCatalogueNode, ByVal systemtag As String, _
                                ByVal channel As String, ByVal data As String, ByVal clipboardflag As CLIPBOARDFLAG, ByVal isnew As Boolean) As Boolean
        Dim node As clsProjectNode
        Dim chnode As IPACTwareProjectNode
        Dim chlist As New List(Of IPACTwareProjectNode)
        Dim i As Integer

        ' Only new nodes and clipboard root nodes dropped on a device node are redirected to one
        ' of its channel nodes. Loaded nodes and clipboard children keep the parent they were
        ' given.
        If (isnew Or clipboardflag = CLIPBOARDFLAG.ROOTNODE) And TypeOf parentnode Is clsProjectNode Then
            For i = 1 To parentnode.Childs.Count
                chnode = parentnode.Childs.Item(i)
                ' A channel qualifies when IsCreateAllowed finds a shared protocol between the
                ' channel and the catalogue node.
                If TypeOf chnode Is clsProjectNodeChannel AndAlso IsCreateAllowed(chnode, catnode, Nothing) Then chlist.Add(chnode)
            Next
            ' Several channels fit, so the user picks one. Each entry pairs the caption of a
            ' channel with the caption of its device.
            If chlist.Count > 1 Then
                m_SelectChannelCol = New clsCollection
                m_SelectChannelDeviceNameCol = New clsCollection
                For Each chnode In chlist
                    m_SelectChannelCol.Add(chnode.Caption)
                    m_SelectChannelDeviceNameCol.Add(parentnode.Caption)
                Next
                ' The modal dialog writes a 1-based choice through SelectedChannel. If it stays at
                ' -1 or 0, the user cancelled, and nothing is created.
                m_SelectedChannel = -1
                PWPOUiKernel.ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, CSELECTCHANNEL)
                If m_SelectedChannel < 1 Then Return False
                ' Converts the 1-based choice into the 0-based list. Example: picking the second
                ' of three channels gives chlist(1).
                parentnode = chlist(m_SelectedChannel - 1)
            ElseIf chlist.Count = 1 Then
                ' With exactly one matching channel, that channel is used without asking the user.
                parentnode = chlist(0)
            End If
        End If
        ' Under a channel node, the caption of the channel overrides any channel name read from
        ' the data.
        If TypeOf parentnode Is clsProjectNodeChannel Then channel = parentnode.Caption

        node = New clsProjectNode(parentnode, catnode, systemtag, channel, data, clipboardflag)
        ' The node is listed as new while it is attached, announced and, if it is new, loaded.
        ' NewCreatedNodeList shows it during that time only.
        SyncLock m_NewProjectNodeList
            m_NewProjectNodeList.Add(node)
        End SyncLock
        Try
            If Not parentnode Is Nothing Then CType(parentnode, IPACTwareProjectNodeTopology).OnAddChild(node)
            DoOnCreateNodeCallback(parentnode, node, True)
            ' Only a newly created node loads its DTM at once. Nodes created from saved or
            ' clipboard data are left unloaded.
            If isnew Then CType(node, IPACTwareProjectNode).ForceLoad()
        Finally
            ' Runs even if attaching or loading throws, so a failed node never stays in the
            ' new-node list.
            SyncLock m_NewProjectNodeList
                m_NewProjectNodeList.Remove(node)
            End SyncLock
        End Try
        Return True
    End Function

    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "PWDO_FDT12"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return CCLASSID_PWDO_FDT
        End Get
    End Property
    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PWDO
        End Get
    End Property

    ''' <summary>
    ''' The sink must also implement IPACTwareDescriptor, because its id is the key. If the cast
    ''' throws, the error is shown and the method returns False.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean Implements IPACTwareDevice2.AddEventSink
        Dim res As Boolean = False
        Dim desc As IPACTwareDescriptor

        Try
            TraceIn()

            desc = CType(sink, IPACTwareDescriptor)
            res = m_CallbackCol2.Add(sink, desc.id)
            ' Overwrites the result of Add, so success is reported whenever no exception was
            ' thrown.
            res = True

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The sink is found by its descriptor id, and the result of Remove is returned.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean Implements IPACTwareDevice2.RemoveEventSink
        Dim res As Boolean = False
        Dim desc As IPACTwareDescriptor

        Try
            TraceIn()

            desc = CType(sink, IPACTwareDescriptor)
            res = m_CallbackCol2.Remove(desc.id)

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Starts an asynchronous exchange. The return value only says whether the action started; the
    ''' outcome arrives later through OnExchangeProjectNode.
    ''' </summary>
    Public Function ExchangeProjectNode(prjnod As IPACTwareProjectNode, cataloguenod As IPACTwareCatalogueNode, refid As String) As Boolean Implements PWID.IPACTwareDevice.ExchangeProjectNode
        Dim res As Boolean = False
        Dim action As clsActionExchangeDevice

        Try
            TraceIn()

            action = New clsActionExchangeDevice(modGlobalVariables.PWPOUiKernel, prjnod, cataloguenod, refid)
            ' The handler is attached before the start so that a state change raised during
            ' StartAction is not missed.
            AddHandler action.StateChanged, AddressOf ExchangeDevice_StateChanged
            res = action.StartAction()
            ' An action that failed to start will never reach a terminal state, so it is cleaned
            ' up here instead of in the handler.
            If res = False Then
                RemoveHandler action.StateChanged, AddressOf ExchangeDevice_StateChanged
                action.Dispose()
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Same as AddEventSink, but for version 1 sinks, which receive successful actions only.
    ''' </summary>
    Public Function IPACTwareDevice_AddEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.AddEventSink
        Dim res As Boolean = False
        Dim desc As IPACTwareDescriptor

        Try
            TraceIn()

            desc = CType(sink, IPACTwareDescriptor)
            res = m_CallbackCol.Add(sink, desc.id)
            res = True

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    Public Function IPACTwareDevice_RemoveEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.RemoveEventSink
        Dim res As Boolean = False
        Dim desc As IPACTwareDescriptor

        Try
            TraceIn()

            desc = CType(sink, IPACTwareDescriptor)
            res = m_CallbackCol.Remove(desc.id)

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Refuses the creation when IsCreateAllowed fails. A new node created here also loads its DTM,
    ''' and may ask the user to choose a channel.
    ''' </summary>
    Public Function CreateNode(ByVal oParentNode As IPACTwareProjectNode, _
                               ByVal oClipboard As IPACTwareProjectNode, _
                               ByVal oCatalogueNode As IPACTwareCatalogueNode) As Boolean Implements IPACTwareDevice.CreateNode
        Dim res As Boolean = False

        Try
            TraceIn()
            ' When only oClipboard is given, this call fills oCatalogueNode with the catalogue
            ' object of the clipboard node, which the next call then uses.
            res = IsCreateAllowed(oParentNode, oCatalogueNode, oClipboard)
            If res Then
                ' Always creates a fresh node: empty system tag, channel and data, not from the
                ' clipboard, isnew True.
                res = CreateNode(oParentNode, oCatalogueNode, "", "", "", CLIPBOARDFLAG.NONE, True)
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    Public Function IPACTwareDevice_DeleteNode(ByVal node As IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean Implements IPACTwareDevice.DeleteNode
        Dim res As Boolean = False

        Try
            TraceIn()
            res = DeleteNode(node, deletepermanent)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    Public Function GetCatalogueNodes() As Boolean Implements PWID.IPACTwareDevice.GetCatalogueNodes
        Dim res As Boolean = False
        Dim cat As clsCreateCatalogueHelper

        Try
            TraceIn()
            ' The scan runs in this process or through an external scanner, depending on the flag
            ' read from the program parameters.
            cat = New clsCreateCatalogueHelper(m_UseExternalCatalogScanner)
            res = cat.CreateCatalogue()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The scanner side of the external catalogue scan (the program started with -CATALOGSCAN=hwnd
    ''' [-LASTPROGID=progid]): the in-process scan after lastprogid, each report sent to the window hwnd.
    ''' </summary>
    Public Function CatalogScan(ByVal hwnd As Long, ByVal lastprogid As String) As Boolean
        ' Only these two globals are set here, and Initialise is not called on this path.
        modGlobalVariables.PACTware = New clsPACTware
        modGlobalVariables.DtmBehaviorCol = New clsCollection
        Using scanner As New clsCreateCatalogueIntern(lastprogid)
            ' The hwnd value is wrapped as an IntPtr for the helper that sends the reports.
            Return scanner.CreateCatalogue(New clsCreateCatalogueHelper(New IntPtr(hwnd)))
        End Using
    End Function

    ''' <summary>
    ''' Reads and writes the LCID of MainLanguage. Setting it also relabels every node through
    ''' SetLanguage.
    ''' </summary>
    Public Property Language() As Integer Implements PWID.IPACTwareDevice.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(value As Integer)
            MainLanguage.SetLanguageLcid(value)
            SetLanguage()
        End Set
    End Property

    ''' <summary>
    ''' Moves a node only after its DTM is loaded. If ForceLoad fails, nothing is moved, no callback
    ''' is sent and False is returned.
    ''' </summary>
    Public Function MoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareDevice.MoveNode
        Dim oldparentnd As IPACTwareProjectNode
        Dim res As Boolean = False

        Try
            TraceIn()
            If node.ForceLoad Then
                If node.Parents.Count > 0 Then
                    ' The old parent is captured before the move, because the move changes Parents
                    ' and the callbacks need both parents.
                    oldparentnd = node.Parents.Item(1)
                Else
                    oldparentnd = Nothing
                End If
                res = CType(node, clsProjectNode).MoveNode(newparentnode)
                DoOnMoveNodeCallback(node, newparentnode, oldparentnd, res)
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Initialise has to run before any other member, because it sets every global used elsewhere.
    ''' Order matters: the globals and logging come first, then language, threading, the GUI form,
    ''' the load limits, the registry flags, and last the action provider registration.
    ''' </summary>
    Public Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean Implements IPACTwareDeviceInt.Initialise
        Dim res As Boolean = False
        Dim localregistrybase As String
        Dim objstring As String
        Const PATH_PWDO_FDT As String = "\PWDO\"

        Try
            TraceIn()
            ' A new clsPACTware is created on every call; its registry path is the base for all
            ' settings read below.
            modGlobalVariables.PACTware = New clsPACTware
            localregistrybase = modGlobalVariables.PACTware.LocalMachineRegistryPath

            modGlobalVariables.PWBO = kernel
            modGlobalVariables.PWBOLog = CType(kernel, IPACTwareLog)
            If TypeOf kernel Is IPACTwareLog3 Then
                modGlobalVariables.PWBOLog3 = CType(kernel, IPACTwareLog3)
            End If
            modGlobalVariables.PWBOError = CType(kernel, IPACTwareErrorHandler)

            modGlobalVariables.DtmBehaviorCol = New clsCollection

            modGlobalVariables.PWPOUiKernel = PWBO.UserInterface
            modGlobalVariables.PWPOWindowCol = CType(PWBO.UserInterface(), PWID.IPACTwareWindowCollection)
            modGlobalVariables.PWDB = PWBO.Database
            modGlobalVariables.PWDO = Me
            modGlobalVariables.PWDOInt = Me

            ' Subscribes to log switching and copies the current state at once, so tracing is
            ' correct from the start.
            CType(PWBO, PWID.IPACTwareLog3).AddEventSink3(Me)
            SetDebugState(CType(PWBO, PWID.IPACTwareLog3).LogActive)

            Init()

            MainLanguage = New clsLanguage(modGlobalVariables.PACTware, LANGDESFILE, "PWHLPGER.CHM")

            ' SetLanguage runs once either way: through the Language setter when the LCID differs,
            ' or directly when it is the same.
            If Language <> kernel.Language Then
                Language = kernel.Language
            Else
                SetLanguage()
            End If

            ' Compared in upper case, so "multi" and "Multi" also select multi-threading. A
            ' missing or unknown value selects CTHREAD_NONE.
            objstring = UCase(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localregistrybase & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, "Threading", ""))

            Select Case objstring
                Case "SINGLE"
                    m_ThreadMode = CTHREAD_SINGLE
                Case "MULTI"
                    m_ThreadMode = CTHREAD_MULTI
                Case Else
                    m_ThreadMode = CTHREAD_NONE
            End Select

            ' Without threading, the FDT container is built on this thread. Otherwise the build is
            ' queued on a new synchronizer, and Initialise may return before the container exists.
            If m_ThreadMode = CTHREAD_NONE Then
                CreateFDTContainer()
            Else
                m_Synchronizer = NewSynchronizer("PWDO_FDT12 MainThread")
                m_Synchronizer.BeginInvoke(m_CreateFDTContainerDelegate)
            End If

            ' Showing the form and then hiding it gives it a window without leaving it on screen;
            ' GuiThreadInvoke and GuiThreadBeginInvoke go through this form.
            m_FrmGuiThreadAction = New frmGuiThreadAction
            m_FrmGuiThreadAction.Show()
            m_FrmGuiThreadAction.Visible = False

            ' Both sets of limits are read now; OnSetParameter later picks one of them. Until then
            ' m_MinNodes and m_MaxNodes stay 0.
            GetDynamicLoadParameter(CMEM_NONE, m_MinNodesDef(0), m_MaxNodesDef(0))
            GetDynamicLoadParameter(CMEM_NORMAL, m_MinNodesDef(1), m_MaxNodesDef(1))

            ' Program parameter events exist only if the UI kernel implements them; without them,
            ' OnSetParameter is never called.
            If TypeOf modGlobalVariables.PWPOUiKernel Is IPACTwareProgramParameter Then
                CType(modGlobalVariables.PWPOUiKernel, IPACTwareProgramParameter).AddEventSink(Me)
            End If

            ' Each flag is True only for the value YES, in any case. LoadDTMOnConnect defaults to
            ' YES and the others to NO.
            objstring = UCase(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localregistrybase & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, "DisplayLoadState", "NO"))
            m_DisplayLoadState = (objstring = "YES")

            objstring = UCase(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localregistrybase & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, "LoadDTMOnConnect", "YES"))
            m_LoadDTMOnConnect = (objstring = "YES")

            objstring = UCase(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localregistrybase & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, "DisplaySingleChannel", "NO"))
            m_DisplaySingleChannel = (objstring = "YES")

            objstring = UCase(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localregistrybase & PATH_PWDO_FDT, CCLASSID_PWDO_FDT, "ChannelVisibleOnCreation", "NO"))
            m_ChannelVisibleOnCreation = (objstring = "YES")

            ' Registers this object as an action provider of the kernel, so StartAction is called
            ' to load DTMs.
            CType(PWBO, PWID.IPACTwareLoadAction).AddActionProvider(Me)

            res = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Copies recursively and overwrites existing files. dirrule is added to each copied
    ''' subdirectory after its contents are copied, and filerule to each copied file. The
    ''' destination root itself gets no rule from this call.
    ''' </summary>
    Private Sub CopyDirectory(src As String, dst As String, Optional dirrule As FileSystemAccessRule = Nothing, Optional filerule As FileSystemAccessRule = Nothing)
        Dim dirsecurity As DirectorySecurity
        Dim dstfname As String
        Dim copyitem As String
        Dim filesecurity As FileSecurity

        ' Makes sure the destination ends in a separator, so file names can be appended to it
        ' directly.
        dst = clsFile.AddDirSep(dst)
        If Not Directory.Exists(dst) Then
            Directory.CreateDirectory(dst)
        End If
        For Each copyitem In Directory.GetFileSystemEntries(src)
            dstfname = dst & Path.GetFileName(copyitem)
            If Directory.Exists(copyitem) Then
                ' Recursion comes first, so the rule is added to the subdirectory after everything
                ' below it has been copied.
                CopyDirectory(copyitem, dstfname, dirrule, filerule)
                ' Copy Directory with ACL 
                If Not dirrule Is Nothing Then
                    ' The rule is added to the existing ACL of the copy and not set in its place.
                    dirsecurity = Directory.GetAccessControl(dstfname)
                    dirsecurity.AddAccessRule(dirrule)
                    Directory.SetAccessControl(dstfname, dirsecurity)
                End If
            Else
                File.Copy(copyitem, dstfname, True)
                ' file copy with Acl
                If Not filerule Is Nothing Then
                    filesecurity = File.GetAccessControl(dstfname)
                    filesecurity.AddAccessRule(filerule)
                    File.SetAccessControl(dstfname, filesecurity)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Undoes Initialise. It first detaches from the kernel, so no more events or actions arrive,
    ''' then disposes synchronizers, clears the globals, closes the GUI form, and calls DeInit last.
    ''' </summary>
    Public Sub Terminate() Implements IPACTwareDeviceInt.Terminate
        Dim ix As Integer
        Dim snc As clsSynchronizer

        Try

            TraceIn()

            CType(PWBO, PWID.IPACTwareLoadAction).RemoveActionProvider(Me)
            CType(PWBO, PWID.IPACTwareLog3).RemoveEventSink3(Me)

            If TypeOf modGlobalVariables.PWPOUiKernel Is IPACTwareProgramParameter Then
                CType(modGlobalVariables.PWPOUiKernel, IPACTwareProgramParameter).RemoveEventSink(Me)
            End If

            ' In multi mode the main synchronizer is discarded here if its thread is idle.
            ' Otherwise it stays in m_SynchronizerCol and the loop below disposes it.
            MarkSynchronizerAsDisposable(m_Synchronizer)
            m_Synchronizer = Nothing
            DiscardSynchronizers()
            If Not m_CreateDtmSynchronizer Is Nothing Then
                m_CreateDtmSynchronizer.Dispose()
                m_CreateDtmSynchronizer = Nothing
            End If

            ' Disposes every synchronizer that is still registered. An error in one does not stop
            ' the others.
            For ix = 1 To m_SynchronizerCol.Count
                snc = CType(m_SynchronizerCol.Item(ix), clsSynchronizer)
                Try
                    snc.Dispose()
                Catch
                End Try
            Next

            ' From here on, every module-wide reference set in Initialise is cleared.
            PWBO = Nothing

            modGlobalVariables.PWBOLog = Nothing
            modGlobalVariables.PWBOLog3 = Nothing
            modGlobalVariables.PWBOError = Nothing

            modGlobalVariables.PWPOUiKernel = Nothing
            modGlobalVariables.PWPOWindowCol = Nothing
            modGlobalVariables.PWDO = Nothing
            modGlobalVariables.PWDOInt = Nothing

            FDTContainer = Nothing
            PACTware = Nothing
            modGlobalVariables.MainLanguage = Nothing
            modGlobalVariables.DtmBehaviorCol = Nothing

            ' The form may be missing if Initialise failed before creating it.
            If Not m_FrmGuiThreadAction Is Nothing Then
                m_FrmGuiThreadAction.Close()
                m_FrmGuiThreadAction.Dispose()
            End If
            m_FrmGuiThreadAction = Nothing
            DeInit()

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a catalogue node from its persisted text. On any exception it returns Nothing.
    ''' </summary>
    Public Function CreateCatalogueNodeFromBlob(ByVal data As String) As IPACTwareCatalogueNode Implements PWID.IPACTwareDeviceInt.CreateCatalogueNodeFromBlob
        Dim res As IPACTwareCatalogueNode = Nothing
        Dim catnode As clsCatalogueNode
        Dim pers As IPACTwarePersistentData

        Try
            TraceIn()

            catnode = New clsCatalogueNode()

            pers = CType(catnode, IPACTwarePersistentData)
            ' Setting the data fills in the catalogue node's properties from the blob.
            pers.SetData(data)
            res = catnode
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Recreates a saved node from its persisted blob. A device node is matched to a catalogue
    ''' entry; any other node type becomes a channel. Returns False when no catalogue entry matches.
    ''' </summary>
    Public Function CreateNodeFromBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareDeviceInt.CreateNodeFromBlob
        Dim res As Boolean = False
        Dim catnode As clsCatalogueNode
        Dim catnodecoll As IPACTwareCatalogueNodeCollection
        Dim ix As Long
        Dim schannel As String = ""

        Dim svendor As String
        Dim sname As String
        Dim ssystemtag As String
        Dim sclass As String = ""
        Dim snodetype As String

        Try
            TraceIn()

            ' The blob is read as UTF-8 text through PWDataReader; the whole blob is also handed
            ' on as the node's persisted data.
            Using ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
                Using PWReader As New PWDataReader(ms)
                    sname = ""
                    sclass = ""
                    svendor = ""
                    ssystemtag = ""
                    snodetype = ""
                    schannel = ""

                    PWReader.GetValue("Vendor", svendor)
                    PWReader.GetValue("Name", sname)
                    PWReader.GetValue("Classname", sclass)
                    PWReader.GetValue("Id", ssystemtag)
                    ' A blob without a NodeType is treated as a device node.
                    PWReader.GetValue("NodeType", snodetype, CNODETYPE_NODE)

                    If snodetype = CNODETYPE_NODE Then
                        catnodecoll = PWBO.Catalogue
                        For ix = 1 To catnodecoll.Count
                            If TypeOf catnodecoll.Item(ix) Is clsCatalogueNode Then
                                catnode = CType(catnodecoll.Item(ix), clsCatalogueNode)

                                ' The class name is compared case-insensitively and the name
                                ' exactly. Vendor is read but not compared here, unlike the
                                ' clipboard path. The first match wins.
                                If String.Compare(catnode.Classname, sclass, True) = 0 AndAlso CType(catnode, IPACTwareCatalogueNode).Name = sname Then
                                    ' The channel is read only once a catalogue entry has matched.
                                    PWReader.GetValue("Channel", schannel, "")

                                    ' Passes the saved Id as the system tag and isnew False, so
                                    ' the DTM is not loaded here and no channel is chosen again.
                                    res = CreateNode(parentnode, catnode, ssystemtag, schannel, data, CLIPBOARDFLAG.NONE, False)
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        ' Any node type other than a device becomes a channel node carrying the
                        ' saved Id.
                        res = CreateChannel(parentnode, ssystemtag, data)
                    End If

                    PWReader.Close()
                End Using
                ms.Close()
            End Using
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Pastes a node as a clipboard root. It returns the new id of the node, or "" when creation
    ''' fails.
    ''' </summary>
    Public Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As String Implements PWID.IPACTwareDeviceInt.CreateNodeFromClipboardBlob
        Dim res As String = ""

        Try
            TraceIn()
            ' This overload always treats the pasted node as the root of the paste.
            res = CreateNodeFromClipboardBlob(parentnode, data, True)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Pastes one node from clipboard data. The node gets a fresh id instead of the saved one, so a
    ''' pasted copy never shares the id of the original. The caller gets that id back, to use as the
    ''' parent for the pasted children.
    ''' </summary>
    Public Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String, ByVal rootnode As Boolean) As String Implements PWID.IPACTwareDeviceInt2.CreateNodeFromClipboardBlob
        Dim res As String = ""

        ' Raised for the whole paste. Every exception is caught below, so the flag is always
        ' cleared at the end.
        m_CreateNodeFromClipboardActive = True

        Try
            TraceIn()
            Dim sid As String = ""
            Dim flg As CLIPBOARDFLAG
            Dim catnodecoll As IPACTwareCatalogueNodeCollection
            Dim svendor As String
            Dim sname As String
            Dim sclass As String = ""
            Dim schannel As String
            Dim ix As Long
            Dim catnode As clsCatalogueNode
            Dim snodetype As String

            Using ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
                Using PWReader As New PWDataReader(ms)
                    sname = ""
                    sclass = ""
                    svendor = ""
                    schannel = ""
                    snodetype = ""
                    PWReader.GetValue("Vendor", svendor)
                    PWReader.GetValue("Name", sname)
                    PWReader.GetValue("Classname", sclass)
                    PWReader.GetValue("Channel", schannel)
                    PWReader.GetValue("NodeType", snodetype, CNODETYPE_NODE)

                    ' A new GUID becomes the system tag of the pasted node and the value returned.
                    sid = clsGuid.GetGuid()

                    If snodetype = CNODETYPE_NODE Then
                        catnodecoll = PWBO.Catalogue
                        For ix = 1 To catnodecoll.Count
                            If TypeOf catnodecoll.Item(ix) Is clsCatalogueNode Then
                                catnode = CType(catnodecoll.Item(ix), clsCatalogueNode)
                            Else
                                catnode = Nothing
                            End If
                            ' The match is stricter than on the load path: class name
                            ' (case-insensitive), name and vendor must all match.
                            If Not catnode Is Nothing AndAlso String.Compare(catnode.Classname, sclass, True) = 0 AndAlso CType(catnode, IPACTwareCatalogueNode).Name = sname AndAlso _
                                CType(catnode, IPACTwareCatalogueNode).Vendor = svendor Then
                                ' Root pastes may be redirected to a channel of the target device
                                ' by CreateNode; child pastes keep the parent they were given.
                                If rootnode Then
                                    flg = CLIPBOARDFLAG.ROOTNODE
                                Else
                                    flg = CLIPBOARDFLAG.CHILDNODE
                                End If
                                If CreateNode(parentnode, catnode, sid, schannel, data, flg, False) Then
                                    Exit For
                                Else
                                    ' The search stops at the first matching entry. A creation
                                    ' failure clears sid so the caller receives "".
                                    sid = ""
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        ' Non-device nodes are pasted as channels under the fresh id.
                        If Not CreateChannel(parentnode, sid, data) Then
                            sid = ""
                        End If
                    End If
                    PWReader.Close()
                End Using
                ms.Close()
            End Using

            res = sid
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        m_CreateNodeFromClipboardActive = False

        Return res
    End Function

    ''' <summary>
    ''' Only PW_FRM_USERDEFINED with "##SELECTCHANNEL##" yields a control name. Every other
    ''' request yields "".
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, _
                                           ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        ' Matching is an exact string compare on typinfo, and this is the same name CreateNode
        ' passes to ShowModalWindow.
        Dim res As String = ""

        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                    Select Case typinfo
                        Case CSELECTCHANNEL
                            res = CCTRL_CHANNELSELECT
                    End Select
            End Select

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Follows the kernel's logging switch at run time.
    ''' </summary>
    Public Sub OnLogActive(ByVal logactive As Boolean) Implements PWID.IPACTwareLogEvents3.OnLogActive
        SetDebugState(logactive)
    End Sub

    ''' <summary>
    ''' The refid is not checked, so the flag stops any load that StartAction is running.
    ''' </summary>
    Public Sub CancelAction(ByVal refid As String) Implements PWID.IPACTwareAsyncActionProvider.CancelAction
        m_ActionCancel = True
    End Sub

    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareAsyncActionProvider.Caption
        Get
            Return MainLanguage.GetString(TypeName(Me), "ActionLoadDtms", "FDT DTMs instanzieren")
        End Get
    End Property

    ''' <summary>
    ''' Loads every device DTM in the project when the project is small enough, and reports progress
    ''' for each node. Example: with MinNodes 5, a project of 3 nodes is loaded at once, while a
    ''' project of 8 is left to load on demand. It returns False if cancelled.
    ''' </summary>
    Public Function StartAction(ByVal refid As String, ByVal events As PWID.IPACTwareAsyncActionEvents) As Boolean Implements PWID.IPACTwareAsyncActionProvider.StartAction
        Dim ix As Integer
        Dim cnt As Integer
        Dim msgstr As String
        Dim prjnodecol As IPACTwareProjectNodeCollection
        Dim nodecount As Integer
        Dim res As Boolean
        Dim strpercent As String
        Dim displstr As String

        Try
            TraceIn()
            res = False
            ' Clears any earlier cancel, so only a CancelAction made during this run stops it.
            m_ActionCancel = False
            ' The message template has two %s placeholders: the first takes the caption of the
            ' node, the second the progress text.
            msgstr = MainLanguage.GetString(TypeName(Me), "ActionLoadDtm", "Lade <%s> %s")

            SetDebugState(CType(PWBO, IPACTwareLog3).LogActive)
            events.OnMessage(refid, "...")

            ' Counts device nodes only; channel nodes are neither counted nor loaded.
            nodecount = 0
            prjnodecol = PWBO.Project.Collection
            For ix = 1 To prjnodecol.Count
                If TypeOf prjnodecol.Item(ix) Is clsProjectNode Then
                    nodecount += 1
                End If
            Next

            res = True
            ' Loads all nodes when there are at most m_MinNodes of them, when there is no minimum
            ' (-1), or when memory management is turned off for this load. With m_MinNodes at 0,
            ' only an empty project passes the first test.
            If (nodecount <= m_MinNodes) Or (m_MinNodes < 0) Or m_DisableMemoryManagementForLoad Then
                cnt = 0
                For ix = 1 To prjnodecol.Count
                    If TypeOf prjnodecol.Item(ix) Is clsProjectNode Then
                        cnt += 1
                        ' Integer progress with the percentage truncated. For example, 3 of 8
                        ' nodes shows "3/8 37%", since 300 \ 8 = 37. nodecount is at least 1
                        ' here because this line runs only for counted nodes.
                        strpercent = cnt.ToString & "/" & nodecount.ToString & _
                                                    " " & ((100 * cnt) \ nodecount).ToString("0") & "%"
                        ' Replaces only the first %s, so a % in the caption cannot take the place
                        ' of the progress text.
                        displstr = New Text.RegularExpressions.Regex("%s").Replace(msgstr, prjnodecol.Item(ix).Caption, 1)
                        ' Any %s that is left, normally the second one, gets the progress text.
                        ' Example: "Lade <%s> %s" becomes "Lade <Sensor> 3/8 37%".
                        displstr = displstr.Replace("%s", strpercent)
                        events.OnMessage(refid, displstr)

                        ' Loading happens after the message, so the user sees which node is
                        ' loading while it loads.
                        prjnodecol.Item(ix).ForceLoad()
                    End If
                    ' Checked after every project item, so a cancel takes effect after the node
                    ' that is loading now.
                    If m_ActionCancel Then
                        res = False
                        Exit For
                    End If
                Next
            End If
            ' The override is reset even when the limits were not used, so it never carries over
            ' to a later load.
            m_DisableMemoryManagementForLoad = False

            ' The kernel always gets an end notice when no exception occurs, with False after a
            ' cancel.
            events.OnEndAction(refid, res)

            Return res
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Applies the program parameters. The memory-management switch chooses which limits from the
    ''' registry apply, and the catalogue-scan switch sets the scanner mode. Any non-zero number
    ''' counts as on, and a missing or non-numeric value counts as off.
    ''' </summary>
    Public Sub OnSetParameter(ByVal xmlstream As String) Implements PWID.IPACTwareProgramParameterEvents.OnSetParameter
        Dim xml As clsXml
        Dim objstring As String
        Dim idx As Integer

        Try
            TraceIn()
            xml = New clsXml()
            xml.XmlStream = xmlstream
            ' The path uses the x: namespace prefix of clsXml; an empty string is returned when
            ' the element is missing.
            objstring = xml.GetInformation("x:PACTware/x:Parameters/x:UseDTMMemoryManagement/useDTMMemoryManagement", Nothing, "")
            ' Example: "1" selects index 1, the NORMAL registry limits, while "" or "0" selects
            ' index 0, the NONE limits.
            If Val(objstring) <> 0 Then
                idx = 1
            Else
                idx = 0
            End If
            m_MinNodes = m_MinNodesDef(idx)
            m_MaxNodes = m_MaxNodesDef(idx)

            ' Any non-zero value makes GetCatalogueNodes use the external scanner.
            objstring = xml.GetInformation("x:PACTware/x:Parameters/x:UseExternalCatalogScanner/useExternalCatalogScanner", Nothing, "")
            m_UseExternalCatalogScanner = (Val(objstring) <> 0)

            ShowData(PROT_INFO, "Dynamicload Setting: MinNodes=" & m_MinNodes.ToString() & _
                      " MaxNodes=" & m_MaxNodes.ToString())
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every parameter set is accepted.
    ''' </summary>
    Public Function SetParameterValid(ByVal xmlstream As String) As Boolean Implements PWID.IPACTwareProgramParameterEvents.SetParameterValid
        Return True
    End Function

    Public Sub OnChangeState(ByVal id As String, ByVal state As Boolean) Implements PWID.IPACTwareActionEvents.OnChangeState

    End Sub

    ''' <summary>
    ''' The shutdown phase that BeforeNewProject started ends here, whatever success is.
    ''' </summary>
    Public Sub OnNewProject(ByVal success As Boolean) Implements IPACTwareActionEvents.OnNewProject
        m_ProjectShutDownActive = False
    End Sub

    Public Sub OnOpenProject(ByVal success As Boolean) Implements IPACTwareActionEvents.OnOpenProject
        m_ProjectShutDownActive = False
    End Sub

    Public Sub OnSaveProject() Implements IPACTwareActionEvents.OnSaveProject

    End Sub

    Public Sub OnScanDeviceCatalgue(ByVal success As Boolean) Implements IPACTwareActionEvents.OnScanDeviceCatalgue

    End Sub

    Public Function ScanDeviceCatalogueValid() As Boolean Implements IPACTwareActionEvents.ScanDeviceCatalogueValid
        Return True
    End Function

    ''' <summary>
    ''' Marks the start of the closing of the current project; ProjectShutdownActive reads this
    ''' flag.
    ''' </summary>
    Public Sub BeforeNewProject() Implements PWID.IPACTwareActionEvents2.BeforeNewProject
        m_ProjectShutDownActive = True
    End Sub

    Public Sub BeforeOpenProject() Implements PWID.IPACTwareActionEvents2.BeforeOpenProject

    End Sub

    Public Sub BeforeSaveProject() Implements PWID.IPACTwareActionEvents2.BeforeSaveProject

    End Sub

    Public Sub BeforeScanDeviceCatalogue() Implements PWID.IPACTwareActionEvents2.BeforeScanDeviceCatalogue

    End Sub

    Public Sub OnSaveProject2(ByVal success As Boolean) Implements PWID.IPACTwareActionEvents2.OnSaveProject2

    End Sub

    ''' <summary>
    ''' The collections and lists are created here so that the callback, stack and synchronizer
    ''' methods work before Initialise. The constructing thread becomes the thread that SetCursor
    ''' compares against.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_CallbackCol = New clsCollection
        m_CallbackCol2 = New clsCollection
        m_CreateFDTContainerDelegate = New CreateFDTContainerDelegate(AddressOf CreateFDTContainer)
        ' Recorded once. SetCursor changes the cursor directly only when it is called on this
        ' thread.
        m_Thread = Threading.Thread.CurrentThread
        m_NodeStack = New clsProjectNodeCollection
        m_SynchronizerCol = New clsCollection
        m_DelSynchronizerCol = New clsCollection
        m_NewProjectNodeList = New List(Of IPACTwareProjectNode)
    End Sub

    ''' <summary>
    ''' When disposing, the two synchronizers are disposed first. If one of them throws, the fields
    ''' keep their references and False is returned.
    ''' </summary>
    Protected Overrides Function Dispose(disposing As Boolean) As Boolean
        Dim retVal As Boolean = False
        If disposing Then
            Try
                If Not m_Synchronizer Is Nothing Then m_Synchronizer.Dispose()
                If Not m_CreateDtmSynchronizer Is Nothing Then m_CreateDtmSynchronizer.Dispose()
                retVal = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            retVal = True
        End If
        ' Clears the references only after a successful disposal; the collections themselves are
        ' not disposed here.
        If retVal Then
            m_CallbackCol = Nothing
            m_CallbackCol2 = Nothing
            m_Thread = Nothing
            m_NodeStack = Nothing
            m_Synchronizer = Nothing
            m_CreateDtmSynchronizer = Nothing
            m_SynchronizerCol = Nothing
            m_DelSynchronizerCol = Nothing
            m_StaHelper = Nothing
            m_NewProjectNodeList = Nothing
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Handles state changes of exchange actions started by ExchangeProjectNode; the sender is the
    ''' action itself.
    ''' </summary>
    Private Sub ExchangeDevice_StateChanged(sender As Object, newstate As enumPWActionState)
        Dim action As clsActionExchangeDevice

        Select Case newstate
            ' Only terminal states end the exchange. Success is reported only for
            ' DONESUCCESS, and both error and abort are reported as failed.
            Case PWUtil4.enumPWActionState.DONEERROR, PWUtil4.enumPWActionState.DONECANCEL, PWUtil4.enumPWActionState.DONESUCCESS
                ' The handler is detached before the event is raised, so a later state change
                ' cannot report the same exchange a second time.
                action = CType(sender, clsActionExchangeDevice)
                RemoveHandler action.StateChanged, AddressOf ExchangeDevice_StateChanged
                ' The event args carry the new device, the caller's refid, the result code and the
                ' error text of the action. They are disposed right after the event returns, so
                ' handlers must not keep them.
                Using earg As New clsOnExchangeProjectNodeEventArgs(action.NewDevice, action.RefId, CType(IIf(newstate = enumPWActionState.DONESUCCESS, PACTwareEnumSuccess.ID_OK, PACTwareEnumSuccess.ID_FAILED), PACTwareEnumSuccess), action.ErrorText)
                    RaiseEvent OnExchangeProjectNode(Me, earg)
                End Using
                ' The action is disposed here, after a successful start, because
                ' ExchangeProjectNode keeps no reference to it.
                action.Dispose()
        End Select
    End Sub


    ''' <summary>
    ''' Wraps CreateFDTContainer so that Initialise can queue it on the main synchronizer.
    ''' </summary>
    Private Delegate Sub CreateFDTContainerDelegate()
    ''' <summary>
    ''' Lets SetCursor post the cursor change to the GUI thread.
    ''' </summary>
    Private Delegate Sub SetSystemCursorDelegate(ByVal newcursor As System.Windows.Forms.Cursor)
End Class
