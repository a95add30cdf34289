''' <summary>
''' Disconnects one project node with its subtree, or the whole project, one node at a time under a
''' progress dialog. Start builds a short-lived helper, and its Disconnect fills m_Col with the
''' connected, connect-capable nodes. It then hands control to clsProgressAction, which calls
''' DisconnectCallback with START and, when the user wants to stop, with STOPVALID.
''' DisconnectNextNode starts one node and registers this object as that node's event sink, and the
''' node's OnDisConnect event queues the next call through PWPOGuiInvoke. The chain ends in one
''' cleanup branch, which reports any nodes still queued, unloads the progress window and disposes
''' the helper.
''' </summary>
Friend Class clsProjectDisconnectHelper
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareProjectNodeIntEvents, PWID.IPACTwareProjectNodeIntEvents2

    ''' <summary>
    ''' An empty string means the whole project; otherwise it is the id of the node whose connected
    ''' subtree is disconnected.
    ''' </summary>
    Private m_NodeId As String
    Private m_Verbose As Boolean

    Private m_Progress As clsProgressAction = Nothing
    ''' <summary>
    ''' True from the START callback until cleanup; STOPVALID only asks the user while this is set.
    ''' </summary>
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Queue of nodes still to disconnect. Index 1 is taken next, and nodes are inserted at the
    ''' front, so children come before their parents.
    ''' </summary>
    Private m_Col As Collection = Nothing
    ''' <summary>
    ''' Set when the user confirms a stop, or when nodes remain after a failure; it keeps
    ''' DisconnectNextNode from starting another node and makes Disconnect return False.
    ''' </summary>
    Private m_Cancel As Boolean = False
    ''' <summary>
    ''' The node whose disconnect is running and whose events reach this object; its sink is removed
    ''' before the next node starts and on Dispose.
    ''' </summary>
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing

    Private Delegate Sub DelegateDisconnectNextNode(ByVal success As Boolean)
    ''' <summary>
    ''' Kept in a field so OnDisConnect can pass DisconnectNextNode to BeginInvoke; it is Nothing
    ''' until DisConnectCallbackStart sets it.
    ''' </summary>
    Private m_DisconnectNextNodeDlgt As DelegateDisconnectNextNode = Nothing


#Region "construction/destruction"
    ''' <summary>
    ''' Returns True when no node needed disconnecting; otherwise it returns the progress action's
    ''' result, which becomes False after a user cancel or when m_Cancel was set.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, _
                                ByVal verbose As Boolean) As Boolean
        Dim helper As clsProjectDisconnectHelper = Nothing

        helper = New clsProjectDisconnectHelper(nodeid, verbose)
        Return helper.Disconnect()

    End Function

    'construktor
    Private Sub New(ByVal nodeid As String, _
                    ByVal verbose As Boolean)
        MyBase.New()

        m_NodeId = nodeid

        m_Verbose = verbose

    End Sub
    'destruktor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim b As Boolean = False

        If disposing Then
            Try

                If (Not m_CurrentNode Is Nothing) Then
                    CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt).RemoveEventSink(Me)
                End If

                If (Not m_Progress Is Nothing) Then
                    m_Progress.Dispose()
                End If

                b = True

            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            b = True
        End If

        b = True ' disposing

        If b Then
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing
            m_DisconnectNextNodeDlgt = Nothing
        End If

        Return b

    End Function
#End Region

#Region "start"
    ''' <summary>
    ''' Here success = True means there is nothing to do; it turns False as soon as a node needs
    ''' disconnecting, and that is what starts the progress action.
    ''' </summary>
    Private Function Disconnect() As Boolean
        Dim i As Integer
        Dim childnode As PWID.IPACTwareProjectNode
        Dim node As PWID.IPACTwareProjectNode
        Dim descriptor As PWID.IPACTwareDescriptor
        Dim col As PWID.IPACTwareProjectNodeCollection
        Dim success As Boolean = False

        col = PWBO.Project.Collection

        '////////////////////////////////////////////////////////////////////////////////////////////////
        'check if there is any node that is active -> ask if node should be disconnected
        success = True
        '///////////////////////////////////////////////////////////////////////////////
        m_Col = New Collection
        ''''''''''''''''''''''''''''''''''''
        ' run for whole prj
        If m_NodeId = "" Then
            '////////////////////////////////////////////
            ' check the connection for whole prj
            For i = 1 To col.Count Step 1
                childnode = col.Item(i)

                ' A node counts only when it is connected, offline or online, and its catalogue
                ' object supports the connect use case; one such node is enough to stop the scan.
                If (childnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or _
                    childnode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And _
                    childnode.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then

                    success = False
                    Exit For
                End If
            Next

            If Not success Then
                'add only root nodes
                For i = 1 To col.Count Step 1
                    childnode = col.Item(i)
                    ' Only roots are passed in because AddToDisconnectCol recurses into children
                    ' itself; starting from every node would queue descendants more than once.
                    If childnode.Parents.Count = 0 Then
                        AddToDisconnectCol(childnode)
                    End If
                Next
            End If
        Else
            ''''''''''''''''''''''''''
            'get node
            node = col.Item(m_NodeId)

            ' Same test as the whole-project scan; when it holds, the node and its connected
            ' descendants are queued.
            If (node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or _
                node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And _
                node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then

                'add
                AddToDisconnectCol(node)
                success = False
            End If
            '////////////////////////////////////////////
        End If
        '////////////////////////////////////////////////////////////////////////////////////////////////

        If Not success Then
            m_Progress = New clsProgressAction(AddressOf DisconnectCallback, _
                                                Me, _
                                                MainLanguage.GetString(TypeName(Me), "Disconnect", "Verbindung trennen"), _
                                                True, m_Verbose)

            success = m_Progress.Start()

            ' IsDisposed is checked because the run can already have ended and disposed this
            ' helper while Start was running.
            If success And Not Me.IsDisposed Then
                ' number was canceled
                If m_Progress.UserCancel Then
                    ' After a cancel in the progress dialog, each node still queued is reported to
                    ' the project through DoOnDisconnectNode before disposal.
                    For i = 1 To m_Col.Count Step 1
                        descriptor = m_Col.Item(i)
                        CType(PWBO.Project, clsProject).DoOnDisconnectNode(descriptor, False, True)
                    Next

                    Me.Dispose()
                    success = False
                End If
            End If
        End If


        ' m_Cancel makes a run stopped through STOPVALID, or by a failed node, report False even
        ' when the progress action succeeded.
        Return success And Not m_Cancel
    End Function

    ''' <summary>
    ''' Example: a connected root R with connected children A and B is visited as R, A, B. R goes in
    ''' alone, A is inserted at index 1 giving A, R, and B then gives B, A, R, so both children are
    ''' disconnected before R.
    ''' </summary>
    Private Sub AddToDisconnectCol(ByVal node As PWID.IPACTwareProjectNode)

        'if online and connected -> add to disconnect col
        If (node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or _
            node.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Or _
            Not node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT)) Then

            ' Only connect-capable nodes are queued; the others are just traversed so that
            ' connected descendants below them are found.
            If node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                If (m_Col.Count = 0) Then
                    m_Col.Add(node)
                Else
                    m_Col.Add(node, , 1)
                End If
            End If

            'get childs
            Dim i As Long

            For i = 1 To node.Childs.Count Step 1
                AddToDisconnectCol(node.Childs.Item(i))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Answers whether the progress action may stop, and before the run is active it always may.
    ''' While the run is active, Yes to message 215 stops and sets m_Cancel, and Cancel asks the
    ''' running node to cancel and stops only if that succeeds.
    ''' </summary>
    Private Function DisConnectCallbackStopValid() As Boolean
        Dim cancel As Boolean = False

        If m_Active Then
            Select Case ShowMessage(215, _
                                    PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, _
                                    0, _
                                    "")
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES
                    cancel = True
                    m_Cancel = True

                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_CANCEL
                    ' cancel for running operation
                    If Not m_CurrentNode Is Nothing Then
                        If CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt).Cancel() Then
                            cancel = True
                        End If
                    End If

                ' These answers, and No, leave cancel False, so the run goes on.
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_ABORT, _
                     PWID.PACTwareEnumMessageReturn.ID_MSGRC_RETRY, _
                     PWID.PACTwareEnumMessageReturn.ID_MSGRC_IGNORE

            End Select

        Else
            cancel = True
        End If

        Return cancel
    End Function

    ''' <summary>
    ''' With an empty queue this returns False as the START result and starts nothing.
    ''' </summary>
    Private Function DisConnectCallbackStart() As Boolean
        Dim success As Boolean = False

        m_Active = True

        m_DisconnectNextNodeDlgt = AddressOf DisconnectNextNode

        If (m_Col.Count > 0) Then
            ' Two steps more than the node count: with 3 nodes Max is 5, the state starts at 1,
            ' and each started node advances it, reaching 4 after the third.
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            ' Only the first node is started here; the rest follow from OnDisConnect events.
            DisconnectNextNode(True)
            success = True
        Else
            success = False
        End If

        Return success
    End Function

    ''' <summary>
    ''' Callback types other than STOPVALID and START return False.
    ''' </summary>
    Private Function DisconnectCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, _
                                      ByVal dataobject As Object) As Boolean

        Dim success As Boolean = False

        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                success = DisConnectCallbackStopValid()

            Case clsProgressAction.CALLBACK_TYPE.START
                success = DisConnectCallbackStart()
        End Select

        Return success

    End Function

    ''' <summary>
    ''' Called once from DisConnectCallbackStart and then once per finished node, with that node's
    ''' result.
    ''' </summary>
    Private Sub DisconnectNextNode(ByVal success As Boolean)
        If Not Me.IsDisposed Then

            ' remove events
            If Not m_CurrentNode Is Nothing Then
                Dim projnodeint As PWID.IPACTwareProjectNodeInt

                projnodeint = m_CurrentNode
                projnodeint.RemoveEventSink(Me)

                m_CurrentNode = Nothing
            End If

            If (success) Then
                ' From here success means "another node was started", so an empty queue, a failed
                ' node, a cancel or a refused node all lead to cleanup.
                success = False

                'if cancel -> db has stopped the download
                If Not m_Cancel And m_Col.Count > 0 Then
                    Dim projnodeint As PWID.IPACTwareProjectNodeInt

                    ' get 
                    m_CurrentNode = m_Col.Item(1)
                    m_Col.Remove(1)

                    ' The project can refuse the disconnect for this node; then nothing is started
                    ' and the run ends.
                    success = CType(PWBO.Project, clsProject).DisconnectNodeValid(m_CurrentNode)

                    If success Then

                        'add events
                        projnodeint = m_CurrentNode
                        ' The sink is added before Disconnect is called so that an OnDisConnect
                        ' raised during the call still reaches this helper.
                        projnodeint.AddEventSink(Me)
                        m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)

                        projnodeint.Disconnect()
                    End If

                End If

            End If

            ' This branch is also the normal end, reached when the queue has run empty.
            If Not success Then
                ' clean up
                m_Active = False

                If (m_Col.Count > 0) Then
                    ' Nodes left after a failure or cancel are each reported through
                    ' DoOnDisconnectNode, and m_Cancel makes Disconnect return False.
                    m_Cancel = True ', als Item gelöscht werden muss dh von hinten beginnen
                    For i As Integer = m_Col.Count To 1 Step -1

                        Dim descriptor As PWID.IPACTwareDescriptor
                        descriptor = m_Col.Item(i)

                        'explizite disconnect für dieses gerät
                        CType(PWBO.Project, clsProject).DoOnDisconnectNode(descriptor, False, False)

                    Next

                    m_Col = New Collection
                End If

                If Not Me.IsDisposed Then
                    m_Progress.UnloadWindow()
                    Me.Dispose()
                End If

            End If

        End If
    End Sub
#End Region

#Region " IPACTwareProjectNodeIntEvents 2 "
    ''' <summary>
    ''' Ignores events for any node other than the running one. It hands the result to
    ''' DisconnectNextNode through BeginInvoke, so the next step runs later rather than nested
    ''' inside this handler.
    ''' </summary>
    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect
        Try
            TraceIn()


            If Not Me.IsDisposed Then
                If nodeid = CType(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    'get next node
                    PWPOGuiInvoke.BeginInvoke(m_DisconnectNextNodeDlgt, New Object() {success})
                End If
            End If

            TraceOut(Nothing)

        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
#End Region

#Region " no IPACTwareProjectNodeIntEvents interfaces "
    ''' <summary>
    ''' Events that are not part of a disconnect run are ignored.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
    End Sub
    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
    End Sub
    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
    End Sub
    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
    End Sub
    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
    End Sub
    '/////////////////////////////////////////////////////////////////////////
    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
        'is implementing interface pointer immer ein bool nicht ist daher success immer true
        OnDisConnect(nodeid, True)
    End Sub
    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
    End Sub
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
    End Sub
    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload
    End Sub
    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload
    End Sub
    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub
    Public Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
    End Sub


#End Region

End Class
