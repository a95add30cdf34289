' Deletes a set of project nodes together with all their descendants, one node at a time, under a
' progress window. Start builds a helper whose constructor puts each node and then its children
' into m_Col in parent-first order, skipping ids already present, and then runs the progress
' action, whose callback begins with RemoveNextNode. For each node, the project validates the
' removal, the helper subscribes to the device's events, and the device is asked to delete the
' node. The device's OnDeleteNode reaches NodeDestroyed through BeginInvoke, which either removes
' the next node or closes the window. m_Success, m_Cancel and m_Active are shared by these steps
' and decide the result Start returns.
Imports PWID
Imports PWUtil4.clsString
Imports PWBO.clsCommon
Imports PWUtil4.clsState
Imports PWUtil4

Friend Class clsProjectRemoveNodeHelper
	Inherits clsPWBase
	Implements PWID.IPACTwareDeviceEvents2


#Region " Member "
	Private m_Progress As PWBO.clsProgressAction
	Private m_Active As Boolean = False
	Private m_Col As PWUtil4.clsCollection
	Private m_RefId As String
	Private m_DeletePermanent As Boolean
	Private m_CurrentNode As PWID.IPACTwareProjectNode
	Private m_Success As Boolean
	Private m_Cancel As Boolean = False
#End Region

#Region " Progress Functions "
	''' <summary>
	''' Returns False when the progress action does not start; otherwise returns the result of the
	''' run, False when the user stopped it.
	''' </summary>
	Private Function RemoveNode() As Boolean
		Dim ret As Boolean = False

		m_Progress = New clsProgressAction(AddressOf RemoveNodeCallback, _
																				Nothing, _
																				MainLanguage.GetString(TypeName(Me), "RemoveNode", "Gerätetreiber löschen"), _
																				True, _
																				True)

		' The result is read only after Start returns and reflects m_Success and m_Cancel at that
		' moment.
		If m_Progress.Start Then
			Return m_Success And Not m_Cancel
		End If
	End Function

	''' <summary>
	''' Adds only children the project still finds by id, and recurses only when Add reports the
	''' child as new, so a child already collected is not visited again. For A with children B and
	''' C, and D under B, the order is A, B, D, C.
	''' </summary>
	Private Sub AddChildrenToDeleteCol(ByVal node As PWID.IPACTwareProjectNode)
		Dim lngx As Long
		Dim nodechild As PWID.IPACTwareProjectNode

		For lngx = 1 To node.Childs.Count
			nodechild = node.Childs.Item(lngx)
			If Not PWBO.Project.GetProjectNode(DirectCast(nodechild, PWId.IPACTwareDescriptor).id) Is Nothing Then
				If m_Col.Add(nodechild, DirectCast(nodechild, PWID.IPACTwareDescriptor).id) Then
					AddChildrenToDeleteCol(nodechild)
				End If
			End If
		Next lngx
	End Sub

#End Region

#Region " Functions "
	Private Delegate Sub DelegateNodeDestroyed(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean, ByVal verbose As Boolean)
	Private m_NodeDestroyedDlgt As DelegateNodeDestroyed = Nothing
	''' <summary>
	''' Calls for any node other than the current one (compared by reference) are ignored; the
	''' helper unsubscribes from the current device before deciding whether to go on.
	''' </summary>
	Private Sub NodeDestroyed(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean, ByVal verbose As Boolean)
		If Me.IsDisposed = True Then Exit Sub

		Dim blnNodesLeft As Boolean = True

		If node Is m_CurrentNode Then
			With DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt)
				Dim device As PWID.IPACTwareDevice2 = DirectCast(.DeviceObject, PWID.IPACTwareDevice2)
				If Not device Is Nothing Then
					device.RemoveEventSink(Me)
				End If
			End With
			If blnNodesLeft = True Then
				If m_Col.Count = 0 Then
					blnNodesLeft = False
				End If
			End If
			' Only a device-reported failure, with verbose True, asks the user; answering yes
			' forces the project to drop the node, ignores any error from that, and counts the
			' node as removed.
			If verbose = True Then
				If success = False Then
					If ShowMessage(200, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO Or PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, m_CurrentNode.Caption) = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES Then
						Try
							DirectCast(PWBO.Project, PWBO.clsProject).NodeDestroyed(m_CurrentNode, True)
						Catch ex As Exception

						End Try
						success = True
					End If
				End If
			End If

			If Not success Then m_Success = False
			' The run continues only while nodes remain, this node succeeded, and no stop was
			' chosen; otherwise the current node is cleared and the window is closed.
			If blnNodesLeft = True And success = True And m_Cancel = False Then
				RemoveNextNode()
			Else
				m_CurrentNode = Nothing
				m_Active = False
				m_Progress.UnloadWindow()
			End If
		End If
	End Sub

#End Region

#Region " Progressfunctions "
	Private Function RemoveNodeCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
		Dim ret As Boolean = False

		Try
			Call TraceIn()

			' While a run is active the user is asked. No returns True and sets m_Cancel so
			' NodeDestroyed will not continue; Cancel forces the current node out of the project
			' and ends the run through NodeDestroyed with success False; other answers return
			' False. With no run active, the callback returns True.
			If state = clsProgressAction.CALLBACK_TYPE.STOPVALID Then
				If m_Active = True Then
					Select Case ShowMessage(207, PWID.PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL Or PWID.PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION)

						Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_NO
							ret = True
							m_Cancel = True

						Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_CANCEL

							If m_CurrentNode Is Nothing = False Then
								DirectCast(PWBO.Project, PWBO.clsProject).NodeDestroyed(m_CurrentNode, True)
								NodeDestroyed(m_CurrentNode, False, False)
							End If

					End Select

				Else
					ret = True
				End If

				Return ret
			Else

				' Any other callback state starts the run. The maximum is the node count plus 2,
				' and each node adds 1, so with 3 nodes the bar goes from 1 to 4 out of 5.
				m_Active = True
				m_Progress.Max = m_Col.Count + 2
				m_Progress.SetState(1, "")
				ret = RemoveNextNode()

			End If


			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	Private Function RemoveNextNode() As Boolean
		Dim ret As Boolean = False

		If m_Col.Count > 0 Then
			' Nodes are taken from the front and removed from m_Col at once, so m_Col.Count is the
			' number still waiting.
			m_CurrentNode = CType(m_Col.Item(1), PWID.IPACTwareProjectNode)
			m_Col.Remove(1)
			Dim nodeint As PWID.IPACTwareProjectNodeInt = CType(m_CurrentNode, PWID.IPACTwareProjectNodeInt)

			If nodeint Is Nothing = False Then
				ret = DirectCast(PWBO.Project, PWBO.clsProject).RemoveProjectNodeValid(m_RefId, nodeint)
				If ret = True Then
					' The sink is added before DeleteNode so the device's OnDeleteNode for this
					' node reaches this helper.
					With CType(nodeint.DeviceObject, PWID.IPACTwareDevice2)
						.AddEventSink(Me)
					End With
					m_Progress.SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
					ret = nodeint.DeviceObject.DeleteNode(nodeint, m_DeletePermanent)
				End If
			Else
				m_CurrentNode = Nothing
			End If
		Else
			m_CurrentNode = Nothing
		End If
		' A refusal by the project or a False from DeleteNode ends the run: unsubscribe, mark
		' failure and close the window. An empty list also ends here, with m_Success False.
		If ret = False Then
			If m_CurrentNode Is Nothing = False Then
				With CType(DirectCast(m_CurrentNode, PWID.IPACTwareProjectNodeInt).DeviceObject, PWID.IPACTwareDevice2)
					.RemoveEventSink(Me)
				End With
				m_CurrentNode = Nothing
			End If
			m_Success = False
			m_Active = False
			m_Progress.UnloadWindow()
		Else
			m_Success = True
		End If

		Return ret
	End Function

#End Region

#Region " IPACTwareDeviceEvents2 "
	Public Sub OnDeleteNode(ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnDeleteNode
		Try
			Call TraceIn()

			' Only the node currently being removed is handled, matched by id; NodeDestroyed is
			' queued through PWPOGuiInvoke.BeginInvoke with verbose True, so a reported failure
			' can prompt the user.
			If Me.IsDisposed = False AndAlso CType(node, PWID.IPACTwareDescriptor).id = CType(m_CurrentNode, PWID.IPACTwareDescriptor).id Then
				PWPOGuiInvoke.BeginInvoke(m_NodeDestroyedDlgt, New Object() {node, success, True})
			End If

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try
	End Sub

	Public Sub OnMoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode, ByVal oldparentnode As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnMoveNode

	End Sub

	Public Sub OnCreateNode(ByVal parent As PWID.IPACTwareProjectNode, ByVal node As PWID.IPACTwareProjectNode, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnCreateNode

	End Sub

	Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection, ByVal success As Boolean) Implements PWID.IPACTwareDeviceEvents2.OnGetCatalogueNodes

	End Sub

#End Region

#Region " Sub New "
	''' <summary>
	''' The helper is disposed as soon as RemoveNode returns; device events arriving later find it
	''' disposed and are ignored by NodeDestroyed and OnDeleteNode.
	''' </summary>
	Friend Shared Function Start(ByVal nodecol As PWUtil4.clsCollection, ByVal refid As String, ByVal deletepermanent As Boolean) As Boolean
		Dim ret As Boolean = False
		Dim helper As PWBO.clsProjectRemoveNodeHelper = Nothing

		helper = New PWBO.clsProjectRemoveNodeHelper(nodecol, refid, deletepermanent)

		ret = helper.RemoveNode

		helper.Dispose()

		Return ret
	End Function

	Private Sub New(ByVal nodecol As PWUtil4.clsCollection, _
										ByVal refid As String, _
										ByVal deletepermanent As Boolean)

		Dim lngx As Integer
		Dim nodeproject As PWID.IPACTwareProjectNode
		Dim nodedescriptor As PWID.IPACTwareDescriptor

		m_RefId = refid
		m_Col = New PWUtil4.clsCollection
		For lngx = 1 To nodecol.Count
			nodeproject = CType(nodecol.Item(lngx), PWID.IPACTwareProjectNode)
			nodedescriptor = CType(nodeproject, PWID.IPACTwareDescriptor)
			' Input nodes already collected, whether listed twice or reached as a child of an
			' earlier input node, are skipped.
			If m_Col.Item(nodedescriptor.id) Is Nothing Then
				m_Col.Add(nodeproject, nodedescriptor.id)
				AddChildrenToDeleteCol(nodeproject)
			End If
		Next lngx

		m_DeletePermanent = deletepermanent

		' Created once here and passed by OnDeleteNode to every BeginInvoke.
		m_NodeDestroyedDlgt = New DelegateNodeDestroyed(AddressOf NodeDestroyed)

	End Sub
#End Region

#Region " IDisposable "
	Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
		Dim blnReturn As Boolean = False

		' The progress action is disposed only when disposing is True; the references are cleared
		' and True is returned in every case.
		If disposing Then
			' Dispose managed resources.

			Try
				If Not m_Progress Is Nothing Then m_Progress.Dispose()
				blnReturn = True
			Catch ex As Exception
				Call ShowExeption(ex)
			End Try

		Else

			' Dispose unmanaged resources.

			blnReturn = True

		End If

		blnReturn = True

		If blnReturn = True Then
			m_Col = Nothing
			m_Progress = Nothing
			m_CurrentNode = Nothing

			m_NodeDestroyedDlgt = Nothing
		End If

		Return blnReturn
	End Function

#End Region

End Class
