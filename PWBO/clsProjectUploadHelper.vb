' Uploads a chosen set of project nodes one after another under a progress action that the user
' can stop. Upload builds a queue of nodes, and the progress action's START callback runs
' UploadNextNode for the first node. Each later node starts only when the OnUpload event for the
' current node arrives, so only one node is in progress at a time. The queue, current node and
' cancel flag are shared between these calls. The run ends in Dispose, which detaches the event
' sink and clears the state.
Imports PWID.PACTwareGlobalConst
Imports PWID.CatalogueGlobalConst
Imports System.Windows.Forms

Friend Class clsProjectUploadHelper
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareProjectNodeIntEvents, PWID.IPACTwareProjectNodeIntEvents2

#Region " Declarations "


    ''' <summary>
    ''' An empty id with m_ChildFlag set queues the root trees of the whole project. An empty id
    ''' with the flag clear queues nothing, and Upload returns False.
    ''' </summary>
    Private m_NodeId As String
    Private m_ChildFlag As Boolean
    Private m_Verbose As Boolean

    Private m_Progress As clsProgressAction
    ''' <summary>
    ''' Set once the START callback has run. Before that, a stop request is allowed without asking
    ''' the user.
    ''' </summary>
    Private m_Active As Boolean = False

    ''' <summary>
    ''' Queue of nodes still to upload, in tree order. Nodes are taken from index 1 and removed as
    ''' each one starts.
    ''' </summary>
    Private m_Col As Collection
    ''' <summary>
    ''' Set when the user confirms a stop, or when the run ends with nodes still queued. It stops
    ''' further dequeuing and makes Upload return False.
    ''' </summary>
    Private m_Cancel As Boolean = False

    ''' <summary>
    ''' Node being uploaded now. This object is attached to it as an event sink until the next node
    ''' starts or Dispose runs.
    ''' </summary>
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing

    Private Delegate Sub DelegateUploadNextNode(ByVal success As Boolean)
    ''' <summary>
    ''' Kept in a field so OnUpload can pass it to BeginInvoke. It is assigned in
    ''' UploadCallbackStart.
    ''' </summary>
    Private m_UploadNextNodeDlgt As DelegateUploadNextNode = Nothing

#End Region

#Region " Start "

    ''' <summary>
    ''' Only a local reference to the helper is kept here. Once started, the run is driven by the
    ''' progress action's callbacks and by node events.
    ''' </summary>
    Friend Shared Function Start(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean) As Boolean
        Start = False
        Dim helper As clsProjectUploadHelper = Nothing
        'Create and start instance
        helper = New clsProjectUploadHelper(nodeid, childflag, verbose)
        Return helper.Upload()
    End Function

#End Region

#Region "New And Dispose"

    Private Sub New(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean)
        m_NodeId = nodeid : m_ChildFlag = childflag : m_Verbose = verbose
    End Sub

    ''' <summary>
    ''' Detaches the sink from the current node and disposes the progress action. The result is set
    ''' to True after the Try block even if cleanup threw, so the fields are always cleared.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False
        'Free other state (managed objects).
        If disposing Then
            Try
                If Not m_Progress Is Nothing Then
                    m_Progress.Dispose()
                End If
                If Not m_CurrentNode Is Nothing Then
                    DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt).RemoveEventSink(Me)
                End If
                Dispose = True
            Catch exc As Exception
                Call ShowExeption(exc)
            End Try
        Else
            Dispose = True
        End If
        Dispose = True
        If Dispose Then
            m_Col = Nothing
            m_Progress = Nothing
            m_CurrentNode = Nothing
        End If
    End Function

#End Region

#Region "Upload"

    Private Function Upload() As Boolean
        Dim a As Integer, node As PWID.IPACTwareProjectNode, nodes As PWID.IPACTwareProjectNodeCollection
        Dim success As Boolean = False
        m_Col = New Collection
        nodes = PWBO.Project.Collection
        Dim descriptor As PWID.IPACTwareDescriptor
        'Reading the right project nodes
        If m_NodeId = "" Then
            If m_ChildFlag Then
                'Upload complete project
                If PWBO.Project.Collection.Count > 0 Then
                    For a = 1 To nodes.Count
                        node = nodes.Item(a)
                        ' Recursion starts only from parentless nodes. Each tree is therefore
                        ' entered from its root, and AddToUploadCol reaches the rest.
                        If node.Parents.Count = 0 Then
                            Call AddToUploadCol(node)
                        End If
                    Next
                    success = True
                End If
            End If
        Else
            ' Checks that the id exists before indexing the collection by it.
            If PWBO.Project.GetProjectNode(m_NodeId) IsNot Nothing Then
                node = nodes.Item(m_NodeId)
                If m_ChildFlag Then
                    Call AddToUploadCol(node)
                Else
                    ' A single node is queued without checking the Upload use case.
                    m_Col.Add(node, , , )
                End If
                success = True
            End If
        End If
        'Start upload
        If success Then
            ' UploadCallback receives the STOPVALID and START requests from this progress action.
            m_Progress = New clsProgressAction(AddressOf UploadCallback, Me, MainLanguage.GetString(TypeName(Me), "Upload", "Upload"), False, m_Verbose)
            success = m_Progress.Start
            ' IsDisposed is checked because a run that has finished has already cleared m_Col.
            ' When the user cancelled, only the nodes still queued are passed to DoOnUploadNode.
            ' Nodes already taken from the queue are not.
            If success And Not IsDisposed Then
                If m_Progress.UserCancel Then
                    'Detach the events etc
                    For a = 1 To m_Col.Count
                        descriptor = DirectCast(m_Col.Item(a), PWID.IPACTwareDescriptor)
                        DirectCast(PWBO.Project, clsProject).DoOnUploadNode(descriptor, False, True)
                    Next a
                    Call Dispose()
                    success = False
                End If
            End If
        End If
        ' A confirmed stop or an unfinished queue makes the result False, even when the progress
        ' action succeeded.
        Return success And Not m_Cancel
    End Function

#End Region

#Region "Callback"

    ''' <summary>
    ''' Returns True when stopping is allowed. While a run is active, message 214 asks for
    ''' confirmation first. The current node is then asked to cancel, and if it refuses, message 218
    ''' asks again. m_Cancel is set as soon as the first question is confirmed, so no further node
    ''' starts even when the result is False.
    ''' </summary>
    Private Function UploadCallbackStopValid() As Boolean
        UploadCallbackStopValid = False
        If m_Active Then
            Dim node As PWID.IPACTwareProjectNodeInt
            'Stop
            If ShowMessage(214, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, 0, "") = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                UploadCallbackStopValid = True
            End If
            If UploadCallbackStopValid Then
                If Not m_CurrentNode Is Nothing Then
                    node = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                    UploadCallbackStopValid = node.Cancel
                    If Not UploadCallbackStopValid Then
                        If ShowMessage(218, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, 0, "") = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                            UploadCallbackStopValid = True
                        End If
                    End If
                End If
                m_Cancel = True
            End If
        Else
            UploadCallbackStopValid = True
        End If
    End Function

#End Region

#Region "Upload Handling"

    ''' <summary>
    ''' Depth first, parent before its children, so the queue follows tree order. Children are
    ''' visited even when the parent lacks the Upload use case and is itself not queued.
    ''' </summary>
    Private Sub AddToUploadCol(ByVal node As PWID.IPACTwareProjectNode)
        With node
            If .CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_UPLOAD) Then
                m_Col.Add(node, , , )
            End If
            Dim a As Long
            For a = 1 To CLng(.Childs.Count)
                Call AddToUploadCol(.Childs.Item(a))
            Next a
        End With
    End Sub

#End Region

#Region "Callback start with first node"

    Private Function UploadCallbackStart() As Boolean
        Dim success As Boolean = False
        m_Active = True
        m_UploadNextNodeDlgt = AddressOf UploadNextNode
        If m_Col.Count > 0 Then
            ' Two is added to the count for the surrounding steps. For example, with 3 nodes Max
            ' is 5. The state starts at 1 and each node adds one, so it reaches 4 after the last
            ' node.
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            ' The first node starts synchronously inside the START callback. Every later node
            ' starts from OnUpload.
            Call UploadNextNode(True)
            success = True
        Else
            success = False
        End If
        Return success
    End Function

#End Region

#Region "Callback"

    ''' <summary>
    ''' Callback types other than STOPVALID and START return False.
    ''' </summary>
    Private Function UploadCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        UploadCallback = False
        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                UploadCallback = UploadCallbackStopValid()
            Case clsProgressAction.CALLBACK_TYPE.START
                UploadCallback = UploadCallbackStart()
        End Select
    End Function

#End Region

#Region "Upload Node Handling"

    ''' <summary>
    ''' The success parameter is the result of the previous node; the first call passes True. The
    ''' previous node's sink is removed first, so late events from that node are no longer received.
    ''' </summary>
    Private Sub UploadNextNode(ByVal success As Boolean)
        Dim node As PWID.IPACTwareProjectNodeInt
        If IsDisposed Then
            'Finished
        Else
            If Not m_CurrentNode Is Nothing Then
                node = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                node.RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If
            'Depending on last upload node
            If success Then
                success = False
                ' Both conditions are evaluated because And does not short-circuit.
                If Not m_Cancel And (m_Col.Count > 0) Then
                    m_CurrentNode = DirectCast(m_Col.Item(1), PWID.IPACTwareProjectNode)
                    m_Col.Remove(1)
                    node = DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                    'Adjust progressbar
                    m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
                    ' A node that is neither connected online nor offline is connected only if the
                    ' user agrees to message 205. The connection passes m_ChildFlag. A refusal or
                    ' a failed connection ends the run at this node.
                    If m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE And _
                        m_CurrentNode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
                        If ShowMessage(205, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION, 0, m_CurrentNode.Caption) = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                            success = PWBO.Project.ConnectNode(DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id, m_ChildFlag)
                        End If
                    Else
                        success = True
                    End If
                    If success Then
                        ' The sink is attached before Upload is called so the completion event
                        ' for this node reaches OnUpload; it is removed again at the top of
                        ' the next call, or by Dispose when the run ends here.
                        node.AddEventSink(Me)
                        If success Then
                            success = node.Upload
                        End If
                    End If
                End If
            End If
            ' The run ends here on any failure, on a confirmed stop, or when the queue is empty.
            ' Example: with 3 nodes queued, if the second one fails, 1 node remains, so m_Cancel
            ' is set and Upload reports False.
            If Not success Then
                m_Active = False
                If m_Col.Count > 0 Then
                    m_Cancel = True
                End If
                ' Dispose also detaches the sink from a node whose Upload call returned False,
                ' because m_CurrentNode still refers to it.
                If Not Me.IsDisposed Then
                    m_Progress.UnloadWindow()
                    Me.Dispose()
                End If
            End If
        End If
    End Sub

#End Region

#Region "IPACTwareProjectNodeIntEvents"

    ''' <summary>
    ''' Events for any node other than the current one are ignored. The next step is handed to
    ''' PWPOGuiInvoke.BeginInvoke instead of being called within the event. Exceptions are shown
    ''' here and not passed back to the event source.
    ''' </summary>
    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
        Try
            Call TraceIn()
            If Not Me.IsDisposed Then
                If nodeid = DirectCast(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                    PWPOGuiInvoke.BeginInvoke(m_UploadNextNodeDlgt, New Object() {success})
                End If
            End If
            Call TraceOut(Nothing)
        Catch exc As Exception
            Call ShowExeption(exc)
        End Try
    End Sub

#Region "Not handled variant"

    ''' <summary>
    ''' Only upload completion advances the sequence, so the connect, download and terminate events
    ''' are left empty.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
        'Do nothing
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect
        'Do nothing
    End Sub

    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
        'Do nothing
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
        'Do nothing
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
        'Do nothing
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication
        'Do nothing
    End Sub

#End Region

#Region "Variant 2"

    ''' <summary>
    ''' The version-1 events are left empty for the same reason, except OnUpload.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
        'OnDownload
    End Sub

    Public Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
        'OnConnect
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
        'OnDisconnect
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload
        'OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload
        'OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication
        'OnTerminateApplication
    End Sub

    ''' <summary>
    ''' The version-1 event carries no result and counts as a successful upload.
    ''' </summary>
    Public Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
        OnUpload(nodeid, True)
    End Sub

#End Region

#End Region


End Class
