Option Strict On
Option Explicit On 

Imports PWID
''' <summary>
''' Connects a list of project nodes one after another. The next node is started only when the
''' current node reports OnConnect, and that report is handed to the GUI thread. A progress window
''' shows the steps and lets the user ask to stop.
''' </summary>
Friend Class clsProjectConnectHelper
	Inherits PWUtil4.clsPWBase
	Implements PWID.IPACTwareProjectNodeIntEvents,PWID.IPACTwareProjectNodeIntEvents2
	
	Private Delegate Sub DelegateConnectNextNode(ByVal success As Boolean)
	
	Private m_NodeId As String
	Private m_ChildFlag As Boolean
	Private m_Verbose As Boolean
    Private m_Progress As clsProgressAction
	Private m_Active As Boolean = False
    Private m_Col As Collection
	Private m_Cancel As Boolean = False
	
    Private m_CurrentNode As PWID.IPACTwareProjectNode = Nothing
	Private m_ConnectNextNodeDlgt As DelegateConnectNextNode = Nothing
	
	
	''' <summary>
	''' Returns True when nothing needed connecting, or when the run ended without a cancel.
	''' </summary>
	Friend Shared Function Start(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean) As Boolean
        Dim helper As clsProjectConnectHelper

        helper = Nothing

        helper = New clsProjectConnectHelper(nodeid, childflag, verbose)
		Return helper.Connect()
    End Function
	
    Private Sub New(ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean)
        m_NodeId = nodeid
        m_ChildFlag = childflag
        m_Verbose = verbose
    End Sub
	
	
    ''' <summary>
    ''' The progress object is disposed only when disposing is True. The references are dropped in
    ''' every case.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ende As Boolean
		
		ende = False
        If disposing Then
            Try
                If Not m_Progress Is Nothing Then
                    m_Progress.Dispose()
                End If
                If Not m_CurrentNode Is Nothing Then
                    CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt).RemoveEventSink(Me)
                End If
                
                ende = True
            Catch ex As Exception
                Call ShowExeption(ex)
            End Try
        Else
            ' object already disposed
            ende = True
        End If
		
		' MaxPenalty
		ende = True
		' MaxPenalty
		If ende Then
			m_Col = Nothing
			m_Progress = Nothing
			m_CurrentNode = Nothing
			m_ConnectNextNodeDlgt = Nothing
		End If
		
		Return ende
	End Function
	
	Private Function Connect() As Boolean
        Dim count As Integer
        Dim node As PWID.IPACTwareProjectNode
		Dim tnode As PWID.IPACTwareProjectNode
        Dim nodcol As PWID.IPACTwareProjectNodeCollection
		Dim descr As PWID.IPACTwareDescriptor
        Dim erg As Boolean
		
		' -- Init values
        erg = False
        nodcol = PWBO.Project.Collection
		
		erg = True
		
		m_Col = New Collection
		
		' An empty id means the whole project. The first pass keeps erg True only if every
		' Connect-capable node is already connected (online or offline), and then nothing is
		' connected.
		If m_NodeId = "" Then
			
			' We do not support complex return values, therefore individual errors are not known.
			' Furthermore, several connection errors do not have a mandatory error handling (i.e.
			' connecting to an actor is not an error, if it is already connected.
			' Therefore build a list of items to connect, and then connect them. As long as some
			' of them work (and connect) it is considered as a success.
			
			' build list only for devices, which support Connect (hard test) !!!
			' HACK: distinguish between devices and other node types with use case Connect
			For count = 1 To nodcol.Count
				
				tnode = nodcol.Item(count)
				If ((tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And (tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) And (tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT))) Then
					
					erg = False
					Exit For
				End If
			Next 
			
			If Not erg Then
				
				For count = 1 To nodcol.Count
					
					tnode = nodcol.Item(count)
					' Because of the AndAlso with Connect support, the "Or Not Connect" part can
					' never decide the result. This reduces to: Connect-capable and neither online
					' nor offline connected.
					If (((tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And (tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)) Or Not tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT)) AndAlso tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
					
					m_Col.Add(tnode, vbNullString, Nothing, Nothing)
					End If
					
				Next 
			End If
			
		Else
			
			' A single node id must exist in the project collection.
			tnode = nodcol.Item(m_NodeId)
			' Stop build list on valid connected node

			erg = True
			If ((tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And (tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE) And (tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT))) Then
				
				erg = False
				m_Col.Add(tnode, vbNullString, Nothing, Nothing)
				
				' Walks up the first-parent chain. Parents without Connect support are passed
				' over, and the walk stops at a parent that is connected (online or offline) and
				' Connect-capable. Each parent collected is inserted at position 1, so the list
				' runs root first. For an offline device D under G under C, the list is C, G, D.
				Do 
					
					If tnode.Parents.Count = 0 Then Exit Do
                    tnode = tnode.Parents.Item(1)
                    If Not (((tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE) And (tnode.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)) Or Not tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT)) Then Exit Do
                    If tnode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                        m_Col.Add(tnode, vbNullString, 1, Nothing)
                    End If
				Loop 
				
			End If
			If m_ChildFlag Then AddChildsToConnect(nodcol.Item(m_NodeId), erg)
			
		End If
		
		If Not erg Then
			m_Progress = New clsProgressAction(AddressOf ConnectCallback, Me, MainLanguage.GetString(TypeName(Me), "Connect", "Verbindung aufbauen"), True, m_Verbose)
			
			erg = m_Progress.Start
			
			If (erg And Not Me.IsDisposed) Then
				' On a user cancel, every node still waiting is reported as not connected before
				' the helper disposes itself.
				If m_Progress.UserCancel Then
					
                    For count = 1 To m_Col.Count
                        descr = CType(m_Col.Item(count), PWID.IPACTwareDescriptor)
						Call CType(PWBO.Project, clsProject).DoOnConnectNode(descr, False, True)
					Next count
					Dispose()
					
					erg = False
				End If
			End If
			
		End If
		
		' m_Cancel is set by a confirmed stop or by a failure that left nodes unconnected.
		Return (erg And (Not m_Cancel))
    End Function
	
    ''' <summary>Queues, depth first, the nodes below node that support Connect and are not connected.</summary>
    Private Sub AddChildsToConnect(ByVal node As PWID.IPACTwareProjectNode, ByRef erg As Boolean)
        For i As Integer = 1 To node.Childs.Count
            Dim child As PWID.IPACTwareProjectNode = node.Childs.Item(i)
            If child.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE AndAlso child.OnlineState <> PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE AndAlso child.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                m_Col.Add(child)
                erg = False
            End If
            AddChildsToConnect(child, erg)
        Next
    End Sub

    Private Function ConnectCallbackStopValid() As Boolean
        Dim erg As Boolean
        Dim resp As PACTwareEnumMessageReturn
		
		erg = False
		
		' Before the run is active, a stop is always allowed. While active, only a Yes answer
		' stops it and marks the run cancelled.
		If (m_Active) Then
			
            resp = modMessage.ShowMessage(204, PACTwareEnumMessageTypes.ID_MSG_YESNO Or PACTwareEnumMessageTypes.ID_MSG_QUESTION Or PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, 0, "")
			If resp = PACTwareEnumMessageReturn.ID_MSGRC_YES Then erg = True
			
			
			If erg Then
				m_Cancel = True
			End If
			
		Else
			
			erg = True
			
		End If
		
		Return erg
	End Function
	
	Private Function ConnectCallbackStart() As Boolean
        Dim erg As Boolean

		erg = False
		
		m_Active = True
		m_ConnectNextNodeDlgt = AddressOf ConnectNextNode
		
		If m_Col.Count > 0 Then
			
			' Two extra steps beyond the node count. For 3 nodes, Max is 5, the state starts at 1,
			' and each started connect adds 1.
			m_Progress.Max = (m_Col.Count + 2)
			
            m_Progress.SetState(1, "")
			
			' Passing True starts the chain. Later steps come from OnConnect.
			Call ConnectNextNode(True)
			erg = True
			
		End If
		
		Return erg
	End Function
	
	Private Function ConnectCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
		Dim erg As Boolean
		
		erg = False
		Select Case state
			Case clsProgressAction.CALLBACK_TYPE.StopValid
				erg = Me.ConnectCallbackStopValid()
			Case clsProgressAction.CALLBACK_TYPE.Start
				erg = Me.ConnectCallbackStart()
		End Select
		
		Return erg
	End Function
	
	' ************************************************************************
	' * Routine: ConnectNextNode
	' * Description: This functions loads the next node in the collection of
	' *              nodes to connect to.
	' *              If there are no other nodes to connect to, the progress
	' *              window is closed.
	' * Parameters:
	' *   Input : success of the previous connection
	' *   Output : NONE
	' * Return value: NONE
	' * Sideeffects: If there are no nodes to connect to, the progress window
	' *              is closed.
	' ************************************************************************
    Private Sub ConnectNextNode(ByVal success As Boolean)
        Dim node As PWID.IPACTwareProjectNodeInt
        Dim col As Collection
        Dim count As Integer
        Dim descr As PWID.IPACTwareDescriptor

        If Not Me.IsDisposed Then

            ' The previous node is detached first, so its late events no longer reach this helper.
            node = CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
            If Not node Is Nothing Then
                node.RemoveEventSink(Me)
                m_CurrentNode = Nothing
            End If

            If success Then

                success = False
                If Not m_Cancel And m_Col.Count > 0 Then
                    ' Only NOCONNECTION or UNKNOWN nodes are connected. Others are dropped from the
                    ' list without a step. Exactly one connect is started per call.
                    Do While m_Col.Count > 0
                        m_CurrentNode = CType(m_Col.Item(1), PWID.IPACTwareProjectNode)
                        m_Col.Remove(1)

                        If (m_CurrentNode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION) Or (m_CurrentNode.OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN) Then

                            node = CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
                            node.AddEventSink(Me)
                            With m_Progress
                                .SetState(.CurrentValue + 1, m_CurrentNode.Caption)
                            End With

                            success = node.Connect()
                            Exit Do
                        End If
                    Loop
                End If

            End If

            ' This path also covers the normal end, when the list has run empty.
            If Not success Then

                col = m_Col
                If Not col Is Nothing Then

                    ' The list is swapped for an empty one before reporting, so a call re-entered
                    ' here finds nothing left to start. Leftover nodes are reported last to first
                    ' as not connected, and the run counts as cancelled.
                    m_Col = New Collection
                    m_Active = False

                    If col.Count > 0 Then
                        m_Cancel = True
                        For count = col.Count To 1 Step -1
                            descr = CType(col.Item(count), PWID.IPACTwareDescriptor)
                            Call CType(PWBO.Project, clsProject).DoOnConnectNode(descr, False, False)
                        Next count
                    End If

                    If Not Me.IsDisposed Then
                        m_Progress.UnloadWindow()
                        Call Dispose()
                    End If
                End If

            End If

        End If

    End Sub

    Public Overloads Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnConnect
        Try
            Call TraceIn()

            ' Results for other nodes are ignored. BeginInvoke runs the next step later on the GUI
            ' thread instead of inside the node's event call.
            If Not Me.IsDisposed AndAlso nodeid = CType(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
                PWPOGuiInvoke.BeginInvoke(m_ConnectNextNodeDlgt, New Object() {success})
            End If

            Call TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub

    Public Overloads Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDisConnect
    End Sub

    Public Overloads Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnDownload
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    Public Overloads Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectNodeIntEvents2.OnUpload
    End Sub

    Public Overloads Sub OnConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnConnect
        ' The result-less version of the event is treated as a successful connect.
        Me.OnConnect(nodeid, True)
    End Sub

    Public Overloads Sub OnDisConnect(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDisConnect
    End Sub

    Public Overloads Sub OnDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnDownload
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub

    Public Overloads Sub OnUpload(ByVal nodeid As String) Implements PWID.IPACTwareProjectNodeIntEvents.OnUpload
    End Sub


End Class
