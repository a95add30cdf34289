' Captures a snapshot of an existing project node for the clipboard. The constructor copies the
' source's caption, tag, type, icon, comment, catalogue node, visibility, sort key and persistent
' data string, then gives the copy a new GUID id and the current time as its creation and change
' date. Passing a clipboard parent links the copy into a clipboard tree: the parent goes into this
' node's parents collection, and the parent's OnAddChild puts this node into its children, so
' trees are built parent first. The node interfaces read from this fixed state, while setters,
' device pointers and persistent-data setters change nothing, and the declared events are never
' raised here. Terminate and Dispose drop the topology references.
Imports System.Drawing
Imports PWDiagnosisScanManager
Imports PWUtil4


Public Class clsProjectNodeClipboard
	Inherits clsPWBase
	Implements PWID.IPACTwareProjectNode,
				PWID.IPACTwarePersistentData,
				PWID.IPACTwareProjectNodeTopology

#Region " Member "
	Private m_Caption As String
	Private m_ChildsCol As PWBO.clsProjectNodeCollection
	Private m_ParentsCol As PWID.IPACTwareProjectNodeCollection
	Private m_Icon As System.Drawing.Icon
	Private m_CatalogueNode As PWID.IPACTwareCatalogueNode
	''' <summary>
	''' Event sinks added through AddEventSink, keyed by each sink's descriptor id.
	''' </summary>
	Private m_CallbackCol As PWUtil4.clsCollection = New PWUtil4.clsCollection
	Private m_CallbackIntCol As PWUtil4.clsCollection = New PWUtil4.clsCollection
	Private m_Tagname As String
	Private m_Typ As PWID.PACTwareEnumProjectNodeTyp
	''' <summary>
	''' Serialized data of the source node, taken once in the constructor; GetData returns it
	''' unchanged.
	''' </summary>
	Private m_Persdata As String
	Private m_DeviceName As String
	Private m_SortKey As String
	''' <summary>
	''' A fresh GUID, so the copy's id differs from the source's; node collections key entries by
	''' this id.
	''' </summary>
	Private m_Id As String
	Private m_CreationDate As DateTime
	Private m_ChangeDate As DateTime
	Private m_Comment As String
	Private m_VisibleFlag As Boolean
#End Region

	''' <summary>
	''' The source must implement IPACTwarePersistentDataInfo or IPACTwarePersistentData, and a
	''' non-Nothing clipparentnode must implement IPACTwareProjectNodeTopology; otherwise a CType
	''' throws InvalidCastException out of the constructor.
	''' </summary>
	Public Sub New(ByVal projnode As PWID.IPACTwareProjectNode, ByVal clipparentnode As PWID.IPACTwareProjectNode)

		Dim projcol As clsProjectNodeCollection

		projcol = New clsProjectNodeCollection
		m_ParentsCol = projcol
		' The parents collection holds only the clipboard parent, or stays empty for a top-level
		' copy, which makes ParentNode return Nothing.
		If Not clipparentnode Is Nothing Then
			projcol.Add(clipparentnode)
		End If
		m_ChildsCol = New clsProjectNodeCollection
		m_SortKey = projnode.SortKey
		m_DeviceName = projnode.DeviceName
		m_Caption = projnode.Caption
		m_Tagname = projnode.Tagname
		m_Typ = projnode.Typ
		m_Icon = projnode.Icon
		' The IPACTwarePersistentDataInfo form is used when the source offers it, called with
		' False; only otherwise is the plain GetData used.
		If TypeOf projnode Is PWID.IPACTwarePersistentDataInfo Then
			m_Persdata = CType(projnode, PWID.IPACTwarePersistentDataInfo).GetData(False)
		Else
			m_Persdata = CType(projnode, PWID.IPACTwarePersistentData).GetData()
		End If
		m_Id = clsGuid.GetGuid
		m_CreationDate = Now
		m_ChangeDate = Now
		m_Comment = projnode.Comment
		m_CatalogueNode = projnode.CatalogueObject
		m_VisibleFlag = projnode.Visible
		' Registration comes last because the parent's children collection keys this node by its
		' id, which must already be set at this point.
		If Not clipparentnode Is Nothing Then
			CType(clipparentnode, PWID.IPACTwareProjectNodeTopology).OnAddChild(Me)
		End If

	End Sub

	''' <summary>
	''' After this call Childs and Parents return Nothing; the collections themselves are not
	''' disposed here.
	''' </summary>
	Friend Sub Terminate()
		m_ParentsCol = Nothing
		m_ChildsCol = Nothing
	End Sub

#Region " IPACTwareDescriptor "
	''' <summary>
	''' Falls back to the base descriptor id only while m_Id is empty, and caches that value so
	''' later reads return the same id.
	''' </summary>
	Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
		Get
			If m_Id = "" Then
				m_Id = MyBase.IPACTwareDescriptor_id
			End If
			Return m_Id
		End Get
	End Property

	Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
		Get
			Return PWID.PACTwareEnumObjectTyp.ID_PWPROJECTNODE
		End Get
	End Property
#End Region

#Region " IPACTwareEventSource "

	''' <summary>
	''' The sink must also implement IPACTwareDescriptor: a failed cast is caught by the outer
	''' handler and reported through ShowExeption, while a failure inside the collection's Add is
	''' swallowed; both give False.
	''' </summary>
	Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.AddEventSink
		Dim ret As Boolean = False

		Try
			Call TraceIn()
			Dim sinkdesc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
			Try
				ret = m_CallbackCol.Add(sink, sinkdesc.id)
			Catch ex As Exception
				ret = False
			End Try
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.RemoveEventSink
		Dim ret As Boolean = False

		Try
			Call TraceIn()
			Dim sinkdesc As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
			Try
				ret = m_CallbackCol.Remove(sinkdesc.id)
			Catch ex As Exception
				ret = False
			End Try
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

#End Region


#Region " IPACTwareCallbackObserver "
	''' <summary>
	''' Observers are not stored: both observer methods return False for any sink.
	''' </summary>
	Public Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.AddObjectCallbackObserver
		Dim ret As Boolean = False

		Try
			Call TraceIn()
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	Public Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.RemoveObjectCallbackObserver
		Dim ret As Boolean = False

		Try
			Call TraceIn()

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

#End Region

#Region " IPACTwareDeviceProjectNode "

	ReadOnly Property CatalogueObject() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareProjectNode.CatalogueObject
		Get
			Return m_CatalogueNode
		End Get
	End Property

	''' <summary>
	''' The copy offers no per-descriptor data: this getter returns an empty string and the setter
	''' below returns False, whatever the descriptor.
	''' </summary>
	Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwareProjectNode.GetPersistentData
		Dim ret As String = ""

		Try
			Call TraceIn()
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareProjectNode.SetPersistentData
		Dim ret As Boolean = False

		Try
			Call TraceIn()
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	ReadOnly Property Caption() As String Implements PWID.IPACTwareProjectNode.Caption
		Get
			Return m_Caption
		End Get
	End Property

	''' <summary>
	''' A fixed state, since the data was taken in full when the copy was made.
	''' </summary>
	ReadOnly Property ChangeState() As PWID.PACTwareEnumNodeChangeState Implements PWID.IPACTwareProjectNode.ChangeState
		Get
			Return PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED
		End Get
	End Property

	ReadOnly Property Childs() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Childs
		Get
			Return m_ChildsCol
		End Get
	End Property

	Function GetPrintStream(ByVal type As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNode.GetPrintStream
		Dim ret As String = ""

		Try
			Call TraceIn()
			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	''' <summary>
	''' When no icon was copied, the catalogue node's icon is returned, so a copy without an icon of
	''' its own needs a catalogue node.
	''' </summary>
	ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareProjectNode.Icon
		Get
			If Not (m_Icon Is Nothing) Then
				Return m_Icon
			Else
				Return m_CatalogueNode.Icon
			End If

		End Get
	End Property

	''' <summary>
	''' No live object stands behind a clipboard copy: the pointer is Nothing and releasing it does
	''' nothing.
	''' </summary>
	ReadOnly Property ObjectPointer() As Object Implements PWID.IPACTwareProjectNode.ObjectPointer
		Get
			Return Nothing
		End Get
	End Property

	Public Function GetObjectPointer() As Object Implements PWID.IPACTwareProjectNode.GetObjectPointer
		Return Nothing
	End Function

	Public Sub ReleaseObjectPointer() Implements PWID.IPACTwareProjectNode.ReleaseObjectPointer
	End Sub

	''' <summary>
	''' Fixed value; the copy never connects to a device.
	''' </summary>
	ReadOnly Property OnlineState() As PWID.PACTwareEnumNodeOnlineState Implements PWID.IPACTwareProjectNode.OnlineState
		Get
			Return PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
		End Get
	End Property

	ReadOnly Property Parents() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Parents
		Get
			Return m_ParentsCol
		End Get
	End Property

	ReadOnly Property Tagname() As String Implements PWID.IPACTwareProjectNode.Tagname
		Get
			Return m_Tagname
		End Get
	End Property

	ReadOnly Property Comment() As String Implements PWID.IPACTwareProjectNode.Comment
		Get
			Return m_Comment
		End Get
	End Property

	ReadOnly Property ChangeDate() As Date Implements PWID.IPACTwareProjectNode.ChangeDate
		Get
			Return m_ChangeDate
		End Get
	End Property

	ReadOnly Property CreationDate() As Date Implements PWID.IPACTwareProjectNode.CreationDate
		Get
			Return m_CreationDate
		End Get
	End Property

	''' <summary>
	''' The data sits in m_Persdata from construction on, so the node always reports itself loaded
	''' and ForceLoad has nothing to do.
	''' </summary>
	Function ForceLoad() As Boolean Implements PWID.IPACTwareProjectNode.ForceLoad
		Return False
	End Function

	ReadOnly Property Loaded() As Boolean Implements PWID.IPACTwareProjectNode.Loaded
		Get
			Return True
		End Get
	End Property

	ReadOnly Property Typ() As PWID.PACTwareEnumProjectNodeTyp Implements PWID.IPACTwareProjectNode.Typ
		Get
			Return m_Typ
		End Get
	End Property

	''' <summary>
	''' The setter ignores the value; Visible keeps what was copied from the source.
	''' </summary>
	Property Visible() As Boolean Implements PWID.IPACTwareProjectNode.Visible
		Get
			Return m_VisibleFlag
		End Get
		Set(ByVal Value As Boolean)

		End Set
	End Property

#End Region

#Region " IPACTwareDevice "
	''' <summary>
	''' Declared for the interface; nothing in this class raises it.
	''' </summary>
	Public Event OnDeviceNameChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnDeviceNameChanged

	ReadOnly Property DeviceName() As String Implements PWID.IPACTwareProjectNode.DeviceName
		Get
			Return m_DeviceName
		End Get
	End Property
#End Region

#Region " IPACTwareDevice2 "
	Public Event OnPrivateDialogsEnabledChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnPrivateDialogsEnabledChanged

	''' <summary>
	''' Always True; assignments are ignored.
	''' </summary>
	Property PrivateDialogsEnabled() As Boolean Implements PWID.IPACTwareProjectNode.PrivateDialogsEnabled
		Get
			Return True
		End Get
		Set(ByVal Value As Boolean)

		End Set
	End Property
#End Region

#Region " IPACTwareDeviceProjectNode2	 "
	Public Event OnSortKeyChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnSortKeyChanged

	''' <summary>
	''' The setter ignores the value, so the sort key stays as copied and OnSortKeyChanged is never
	''' raised.
	''' </summary>
	Property SortKey() As String Implements PWID.IPACTwareProjectNode.SortKey
		Get
			Return m_SortKey
		End Get
		Set(ByVal Value As String)

		End Set
	End Property
#End Region

#Region " 	IPACTwarePersistentData 2 "

	''' <summary>
	''' Always False, since none of the setters alter the stored state.
	''' </summary>
	Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
		Get
			Return False
		End Get
	End Property


	Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData

		Dim ret As String = ""
		Try
			Call TraceIn()

			ret = m_Persdata

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	''' <summary>
	''' Locking always succeeds, as the snapshot never changes.
	''' </summary>
	Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
		Dim ret As Boolean = False

		Try
			Call TraceIn()

			ret = True

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

#End Region

#Region " IPACTwareProjectNodeTopology "

	''' <summary>
	''' Item is 1-based, so entry 1 is the single clipboard parent; a top-level copy gives Nothing.
	''' </summary>
	Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
		Get
			If m_ParentsCol.Count = 0 Then
				Return Nothing
			Else
				Return CType(m_ParentsCol.Item(1), PWID.IPACTwareDescriptor)
			End If
		End Get
	End Property

	''' <summary>
	''' Incoming data is discarded; m_Persdata keeps the snapshot.
	''' </summary>
	Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
		Try
			Call TraceIn()

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try
	End Sub


	''' <summary>
	''' ret is never assigned, so the Boolean default False is returned.
	''' </summary>
	Public Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData
		Dim ret As Boolean

		Try
			Call TraceIn()

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	''' <summary>
	''' Accepts every catalogue node; RemoveChildValid likewise accepts every project node.
	''' </summary>
	Public Function AddChildValid(ByVal node As PWID.IPACTwareCatalogueNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.AddChildValid
		Dim ret As Boolean = False

		Try
			Call TraceIn()

			ret = True

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

	''' <summary>
	''' Called from a child's constructor; the child is keyed by its descriptor id, and any
	''' exception is reported through ShowExeption rather than passed to the caller.
	''' </summary>
	Public Sub OnAddChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnAddChild
		Try
			Call TraceIn()

			m_ChildsCol.Add(node)

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try
	End Sub

	''' <summary>
	''' Removes by the node's descriptor id, the same key OnAddChild used.
	''' </summary>
	Public Sub OnRemoveChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnRemoveChild
		Try
			Call TraceIn()

			m_ChildsCol.Remove(node)

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try
	End Sub

	Public Function RemoveChildValid(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.RemoveChildValid
		Dim ret As Boolean = False

		Try
			Call TraceIn()

			ret = True

			Call TraceOut()
		Catch ex As Exception
			Call ShowExeption(ex)
		End Try

		Return ret
	End Function

#End Region

#Region " IDisposable "
	''' <summary>
	''' Returns True for either value of disposing and only drops references; the child and parent
	''' collections are not disposed from here.
	''' </summary>
	Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
		Dim blnReturn As Boolean = False

		blnReturn = True
		If blnReturn = True Then
			m_CallbackIntCol = Nothing
			m_CallbackCol = Nothing
			m_ChildsCol = Nothing
			m_ParentsCol = Nothing
			m_CatalogueNode = Nothing
		End If

		Return blnReturn
	End Function

#End Region

End Class
