' Keeps project nodes in a PWUtil4 clsCollection keyed by each node's descriptor id. Add and
' Remove are Friend, so only this assembly changes the contents, while Count and Item read them
' and give 0 or Nothing once the object is disposed.
Imports PWUtil4

Public Class clsProjectNodeCollection : Inherits clsPWBase : Implements PWID.IPACTwareProjectNodeCollection
	Private m_ProjectNodeCol As PWUtil4.clsCollection

	Public Sub New()
		m_ProjectNodeCol = New PWUtil4.clsCollection
	End Sub

	Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
		Dim blnReturn As Boolean = False

		blnReturn = True
		If blnReturn = True Then
			m_ProjectNodeCol = Nothing
		End If

		Return blnReturn
	End Function

	Friend Function GetClonedCol() As PWUtil4.clsCollection
		Return CType(m_ProjectNodeCol.Clone, PWUtil4.clsCollection)
	End Function

	''' <summary>
	''' The node must implement IPACTwareDescriptor, since DirectCast throws otherwise; its id
	''' becomes the key that Remove also uses.
	''' </summary>
	Friend Sub Add(ByVal ProjectNode As PWID.IPACTwareProjectNode)
		m_ProjectNodeCol.Add(ProjectNode, DirectCast(ProjectNode, PWID.IPACTwareDescriptor).id)
	End Sub

	Friend Sub Remove(ByVal ProjectNode As PWID.IPACTwareProjectNode)
		m_ProjectNodeCol.Remove(DirectCast(ProjectNode, PWID.IPACTwareDescriptor).id)
	End Sub

	Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareProjectNodeCollection.Count
		Get
			Count = 0

			If IsDisposed Then Exit Property

			Count = m_ProjectNodeCol.Count

		End Get
	End Property

	''' <summary>
	''' A String index is matched against each node's id in a linear scan, and the first match is
	''' returned; any other index is taken as a 1-based position, so with three nodes Item(3) gives
	''' the third and Item(0) or Item(4) gives Nothing.
	''' </summary>
	Public Function Item(ByVal index As Object) As PWID.IPACTwareProjectNode Implements PWID.IPACTwareProjectNodeCollection.Item
		Dim ret As PWID.IPACTwareProjectNode = Nothing
		Dim lngx As Long

		If IsDisposed Then Exit Function

		If TypeOf index Is String Then
			'Index ist ein Schlüssel zum Auslesen
			For lngx = 1 To m_ProjectNodeCol.Count
				Dim dsExisting As PWID.IPACTwareDescriptor

				dsExisting = DirectCast(m_ProjectNodeCol.Item(lngx), PWID.IPACTwareDescriptor)
				If dsExisting Is Nothing = False Then
					If dsExisting.id = index Then
						Return DirectCast(dsExisting, PWID.IPACTwareProjectNode)
					End If
				End If
			Next lngx
		ElseIf index > 0 And index <= m_ProjectNodeCol.Count Then
			ret = DirectCast(m_ProjectNodeCol.Item(index), PWID.IPACTwareProjectNode)
		End If

		Return ret
	End Function

End Class
