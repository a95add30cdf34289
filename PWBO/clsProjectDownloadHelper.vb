''' <summary>
''' Downloads a single node, or a node or the whole project with all descendants, one node at a time
''' under a progress dialog. Start builds a short-lived helper, and its Download fills m_Col;
''' clsProgressAction then calls DownloadCallback with START and STOPVALID. DownloadNextNode takes
''' one node, connects it first after asking if it is not connected, registers this object as its
''' sink and starts its download. The node's OnDownload event queues the next call through
''' PWPOGuiInvoke. When the chain ends, project downloads opened along the way are closed in reverse
''' order and the helper is disposed.
''' </summary>
Friend Class clsProjectDownloadHelper
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareProjectNodeIntEvents, PWID.IPACTwareProjectNodeIntEvents2

    Private m_NodeId As String
    ''' <summary>
    ''' When True, descendants are queued too and each node is wrapped in
    ''' StartProjectDownload/EndProjectDownload; the flag is also passed to ConnectNode.
    ''' </summary>
    Private m_ChildFlag As Boolean
    Private m_Verbose As Boolean


    Private m_Progress As clsProgressAction
    Private m_Active As Boolean = False
    ''' <summary>
    ''' Queue of nodes still to download, filled parents first; index 1 is taken next.
    ''' </summary>
    Private m_Col As Collection

    ''' <summary>
    ''' Nodes whose StartProjectDownload succeeded, in start order; it is created per run in
    ''' DownloadCallbackStart.
    ''' </summary>
    Private m_ColEndDownload As Collection
    ''' <summary>
    ''' Set by a confirmed stop, or when nodes remain after a failure; it stops further nodes and
    ''' makes Download return False.
    ''' </summary>
    Private m_Cancel As Boolean = False
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing

    Private Delegate Sub DelegateDownloadNextNode(ByVal success As Boolean)
    ''' <summary>
    ''' Kept in a field so OnDownload can pass DownloadNextNode to BeginInvoke; it is Nothing until
    ''' the run starts.
    ''' </summary>
    Private m_DownloadNextNodeDlgt As DelegateDownloadNextNode = Nothing


#Region "construction/destruction"
    ''' <summary>
    ''' Returns False when nothing was queued, after a user cancel, or when m_Cancel was set;
    ''' otherwise it returns the progress action's result.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, _
                                ByVal childflag As Boolean, _
                                ByVal verbose As Boolean) As Boolean
        Dim helper As clsProjectDownloadHelper = Nothing

        helper = New clsProjectDownloadHelper(nodeid, childflag, verbose)
        Return helper.Download()

    End Function

    'construktor
    Private Sub New(ByVal nodeid As String, _
                    ByVal childflag As Boolean, _
                    ByVal verbose As Boolean)
        MyBase.New()

        m_NodeId = nodeid

        m_ChildFlag = childflag

        m_Verbose = verbose

    End Sub
    'destruktor
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        ' Removes the sink from the running node and disposes the progress action, then drops
        ' references whatever the disposing flag is.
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
            m_DownloadNextNodeDlgt = Nothing
        End If

        Return b
    End Function
#End Region

#Region "start"
    ''' <summary>
    ''' An empty id with childflag False queues nothing and returns False without showing a dialog;
    ''' so does an empty project.
    ''' </summary>
    Private Function Download() As Boolean
        Dim success As Boolean = False

        Dim tmpnode As PWID.IPACTwareProjectNode
        Dim node As PWID.IPACTwareProjectNode
        Dim i As Integer
        Dim descriptor As PWID.IPACTwareDescriptor
        Dim col As PWID.IPACTwareProjectNodeCollection

        m_Col = New Collection

        col = PWBO.Project.Collection

        '''''''''''''''''''''''''''''''''''''
        ' download whole prj or child flag
        If m_NodeId = "" Then
            If m_ChildFlag Then
                If (PWBO.Project.Collection.Count > 0) Then
                    ' add root nodes
                    For i = 1 To col.Count Step 1
                        tmpnode = col.Item(i)

                        ' Only roots are passed in because AddToDownloadCol recurses itself.
                        If tmpnode.Parents.Count = 0 Then
                            AddToDownloadCol(tmpnode)
                        End If
                    Next i

                    success = True
                End If
            End If
        Else
            ' get node by id
            If Not PWBO.Project.GetProjectNode(m_NodeId) Is Nothing Then
                ' An id unknown to GetProjectNode leaves success False, so no dialog starts.
                node = col.Item(m_NodeId)

                If m_ChildFlag = True Then
                    AddToDownloadCol(node)
                Else
                    ' add alone to col
                    m_Col.Add(node)
                End If

                ' success
                success = True
            End If
        End If


        If success Then
            m_Progress = New clsProgressAction(AddressOf DownloadCallback, _
                                                Me, _
                                                MainLanguage.GetString(TypeName(Me), "Download", "Download"), _
                                                False, m_Verbose)
            success = m_Progress.Start()

            If success And Not Me.IsDisposed Then
                ' number was canceled
                If m_Progress.UserCancel Then
                    ' After a cancel in the progress dialog, each node still queued is reported
                    ' through DoOnDownloadNode before disposal.
                    For i = 1 To m_Col.Count Step 1
                        descriptor = m_Col.Item(i)
                        CType(PWBO.Project, clsProject).DoOnDownloadNode(descriptor, False, True)
                    Next

                    Me.Dispose()
                    success = False
                End If
            End If
        End If

        Return success And Not m_Cancel
    End Function

    ''' <summary>
    ''' Answers whether the progress action may stop, and before the run is active it always may.
    ''' While the run is active, Yes to message 206 asks the running node to cancel, and if the node
    ''' refuses, message 218 lets the user stop anyway. The answer also becomes m_Cancel, so no
    ''' further node starts.
    ''' </summary>
    Private Function DownloadCallbackStopValid() As Boolean
        Dim cancel As Boolean = False

        If m_Active Then
            Dim msgid As Short = 206

            If ShowMessage(msgid, _
                           PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, _
                           0, _
                           "") = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                cancel = True
            End If

            If cancel Then
                ' cancel for running operation

                Dim projnodeint As PWID.IPACTwareProjectNodeInt

                If Not m_CurrentNode Is Nothing Then
                    projnodeint = m_CurrentNode
                    cancel = projnodeint.Cancel()

                    If Not cancel Then
                        msgid = 218
                        If ShowMessage(msgid, _
                                       PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, _
                                       0, _
                                       "") = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                            cancel = True
                        End If
                    End If
                End If

                m_Cancel = cancel

            End If

        Else
            cancel = True
        End If

        Return cancel
    End Function

    ''' <summary>
    ''' A node goes in before its children; nodes without the download use case are skipped, but
    ''' their children are still visited. Example: a downloadable R with a non-downloadable child H
    ''' and a downloadable grandchild G queues R, G.
    ''' </summary>
    Private Sub AddToDownloadCol(ByVal node As PWID.IPACTwareProjectNode)
        If node.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_DOWNLOAD) Then
            m_Col.Add(node)
        End If

        'get childs
        Dim i As Long

        For i = 1 To node.Childs.Count Step 1
            AddToDownloadCol(node.Childs.Item(i))
        Next
    End Sub

    Private Function DownloadCallbackStart() As Boolean
        Dim success As Boolean = False
        '''''''''''''''''''''''''''''''''
        'in start startet der download
        m_Active = True


        ' Created fresh so EndProjectDownload is only sent for nodes started in this run.
        m_ColEndDownload = New Collection
        m_DownloadNextNodeDlgt = AddressOf DownloadNextNode

        If (m_Col.Count > 0) Then
            ' With 4 nodes Max is 6; the state starts at 1 and reaches 5 once the fourth node
            ' starts.
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            DownloadNextNode(True)
            success = True
        Else
            success = False
        End If

        Return success
    End Function

    Private Function DownloadCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, _
                                      ByVal dataobject As Object) As Boolean

        Dim success As Boolean = False

        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                success = DownloadCallbackStopValid()

            Case clsProgressAction.CALLBACK_TYPE.START
                success = DownloadCallbackStart()
        End Select

        Return success

    End Function

    ''' <summary>
    ''' Called once from DownloadCallbackStart and then once per finished node, with that node's
    ''' result.
    ''' </summary>
    Private Sub DownloadNextNode(ByVal success As Boolean)
        If Not Me.IsDisposed Then

            ' remove events
            If Not m_CurrentNode Is Nothing Then
                Dim projnodeint As PWID.IPACTwareProjectNodeInt

                projnodeint = m_CurrentNode
                projnodeint.RemoveEventSink(Me)

                m_CurrentNode = Nothing
            End If


            If (success) Then
                ' From here success means the next download was started; an empty queue, a
                ' failure, a declined connect or a cancel all lead to cleanup.
                success = False

                If Not m_Cancel And m_Col.Count > 0 Then
                    ' get 
                    m_CurrentNode = m_Col.Item(1)
                    m_Col.Remove(1)

                    Dim projnodeint As PWID.IPACTwareProjectNodeInt

                    projnodeint = m_CurrentNode

                    ' Progress advances before the connect question, so a node the user declines
                    ' still counts as a step.
                    m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)

                    ' For an unconnected node, No to message 205 leaves success False and ends the
                    ' whole run; Yes connects the node first.
                    If m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE And _
                       m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Then

                        If ShowMessage(205, _
                                        PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO, _
                                        0, _
                                        m_CurrentNode.Caption) = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then

                            success = PWBO.Project.ConnectNode(CType(m_CurrentNode, PWID.IPACTwareDescriptor).id, m_ChildFlag)
                        End If

                    Else
                        success = True
                    End If

                    If success Then
                        ' The sink is added before the download starts so that the node's
                        ' OnDownload reaches this helper.
                        projnodeint.AddEventSink(Me)

                        'start project download
                        If m_ChildFlag Then
                            success = projnodeint.StartProjectDownload()
                            If success Then
                                ' Only a node whose project download started is recorded, so
                                ' EndProjectDownload is sent just to those.
                                m_ColEndDownload.Add(m_CurrentNode)
                            End If
                        Else
                            success = True
                        End If

                        If success Then
                            success = projnodeint.Download()
                        End If

                    End If
                End If
            End If


            ' This branch is also the normal end, reached when the queue has run empty.
            If Not success Then
                ' clean up
                m_Active = False
                ' Every run end (also an early one) ends the started project downloads in reverse start order, children first.
                For i As Integer = m_ColEndDownload.Count To 1 Step -1
                    CType(m_ColEndDownload.Item(i), PWID.IPACTwareProjectNodeInt).EndProjectDownload()
                Next i

                If (m_Col.Count > 0) Then
                    ' Remaining nodes are not downloaded, and m_Cancel makes Download report
                    ' False.
                    m_Cancel = True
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
    ''' Ignores events for other nodes and passes the result to DownloadNextNode through
    ''' BeginInvoke, so the next step runs outside this handler.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
        Try
            TraceIn()


            If Not Me.IsDisposed Then
                If nodeid = CType(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    'get next node
                    PWPOGuiInvoke.BeginInvoke(m_DownloadNextNodeDlgt, New Object() {success})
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
    ''' Events that are not part of a download run are ignored.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
    End Sub
    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect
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
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
        'is implementing interface pointer immer ein bool nicht ist daher success immer true
        OnDownload(nodeid, True)
    End Sub
    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect

    End Sub
    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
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
