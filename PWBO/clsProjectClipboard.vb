' Holds the clipboard as a project: a copy of one project node subtree, offered through the
' project interfaces so that views can list it. The internal AddProjectNode first empties the
' collection, telling every registered sink about each removed node. It then wraps the given node
' and its descendants in clipboard nodes through AddClipboardNode, announcing each addition, and
' finally sets the selected clipboard node. Two sink lists, one per event interface, are keyed by
' the sink's descriptor id and must be filled through AddEventSink or AddEventSink3 before changes
' are seen. Most other project operations do nothing and return a fixed result.
Option Strict Off
Option Explicit On

Imports PWID
Public Class clsProjectClipboard
    Inherits PWUtil4.clsPWBase
	Implements IPACTwareProject4,IPACTwareProjectInt,IPACTwareProject3
	
	''' <summary>
	''' Same object as m_ProjectCollection, set in New; this typed view is used for Add and Remove,
	''' the interface view for counting and lookup.
	''' </summary>
	Private m_ProjectCollectionInt As clsProjectNodeCollection
    Private m_ProjectCollection As IPACTwareProjectNodeCollection
    Private m_ProjectName As String
    ''' <summary>
    ''' Sinks for IPACTwareProjectEvents keyed by the sink's descriptor id; a second Add with the
    ''' same id is reported as already defined.
    ''' </summary>
    Private m_CallbackCol As PWUtil4.clsCollection
    ''' <summary>
    ''' Sinks for IPACTwareProjectEvents3, kept apart because they receive an extra True flag on add
    ''' and remove notifications.
    ''' </summary>
    Private m_CallbackCol3 As PWUtil4.clsCollection
	
    ''' <summary>
    ''' Decides whether a catalogue node may sit under parentnod. With no parent, only a node that
    ''' requires no protocols is valid; otherwise the parent's catalogue object must support at
    ''' least one required protocol id. Example: the parent supports A and B and the node requires C
    ''' and B; the pair B/B matches and the result is True. A node with no required protocols under
    ''' a parent gives False, because the inner loop never runs.
    ''' </summary>
    Private Function IsValidParent(ByVal catalognod As PWID.IPACTwareCatalogueNode, ByVal parentnod As PWID.IPACTwareProjectNode) As Boolean
        Dim r1 As Long
        Dim r2 As Long
        Dim valid As Boolean
        Dim reqprot As PWID.IPACTwareProtocolCollection
        Dim supprot As PWID.IPACTwareProtocolCollection

        valid = False
        If parentnod Is Nothing Then
            valid = (catalognod.RequiredProtocols().Count = 0)
        Else
            reqprot = catalognod.RequiredProtocols
            supprot = parentnod.CatalogueObject.SupportedProtocols

            valid = False
            For r1 = 1 To supprot.Count
                For r2 = 1 To reqprot.Count
                    ' if one supported protocol is in the list required protocol
                    If (supprot.Item(r1).Id = reqprot.Item(r2).Id) Then
                        valid = True
                        ' Exit For leaves only the inner loop; the check after it ends the outer
                        ' one as well.
                        Exit For
                    End If
                Next r2

                If valid Then Exit For
            Next r1

        End If

        IsValidParent = valid
    End Function

    ''' <summary>
    ''' Copies node and, recursively, its children into the clipboard, each wrapped in a clipboard
    ''' node whose parent is the wrapper made one level up (Nothing for the root). A parent is added
    ''' and announced before any of its children, so sinks hear of a child only after its parent.
    ''' </summary>
    Private Sub AddClipboardNode(ByVal node As PWID.IPACTwareProjectNode, ByVal clipparent As PWID.IPACTwareProjectNode)
        Dim c1 As Integer
        Dim id As String
        Dim refid As String
        Dim pnode As clsProjectNodeClipboard
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3

        pnode = New clsProjectNodeClipboard(node, clipparent)

        ' Each copied node gets its own new reference id, passed to both sink lists for this node.
        refid = clsGuid.GetGuid
        id = CType(pnode, PWID.IPACTwareDescriptor).id
        ' The node is in the collection before the sinks are told, so a sink calling
        ' GetProjectNode with this id can find it.
        m_ProjectCollectionInt.Add(pnode)

        For c1 = 1 To m_CallbackCol.Count
            sink = m_CallbackCol.Item(c1)
            Call sink.OnAddProjectNode(refid, id)
        Next c1

        For c1 = 1 To m_CallbackCol3.Count
            sink3 = m_CallbackCol3.Item(c1)
            Call sink3.OnAddProjectNode(refid, id, True)
        Next c1

        For c1 = 1 To node.Childs.Count
            ' Children get pnode, the clipboard wrapper, as parent, not the original node.
            AddClipboardNode(node.Childs.Item(c1), pnode)
        Next c1

    End Sub

	''' <summary>
	''' Registers a sink under its descriptor id. A failing Add gives False and a logged error
	''' rather than an exception.
	''' </summary>
	Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject.AddEventSink
        Dim sinkdesc As PWID.IPACTwareDescriptor

		AddEventSink = True

        Try
            modDebug.TraceIn()

            ' With Option Strict Off this conversion is checked at run time; a sink without
            ' IPACTwareDescriptor fails here and goes to the outer handler.
            sinkdesc = sink

            Try
                AddEventSink = m_CallbackCol.Add(sink, sinkdesc.id)
            Catch ex As Exception
                AddEventSink = False
            End Try
            If Not AddEventSink Then
                ' Already connected, do not generate error
                Call ShowData(PROT_ERROR, "Eventsink already defined! (" & sinkdesc.id & ")")
            End If

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
	End Function
	
	''' <summary>
	''' Removes the sink by its descriptor id; a failing Remove, such as for an unknown id, is
	''' swallowed, so the result is True either way.
	''' </summary>
	Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectEvents) As Boolean Implements PWID.IPACTwareProject.RemoveEventSink
        Dim sinkdesc As PWID.IPACTwareDescriptor
		
		RemoveEventSink = True

        Try
            modDebug.TraceIn()

            sinkdesc = sink

            Try
                m_CallbackCol.Remove(sinkdesc.id)
                RemoveEventSink = True
            Catch ex As Exception
            End Try

            Call modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
	End Function
	
	''' <summary>
	''' Has no body, so it returns False; clipboard content is set only through the
	''' IPACTwareProjectInt overload.
	''' </summary>
	Public Function AddProjectNode(ByVal parentid As String, ByVal clipboardid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject.AddProjectNode
	End Function
	
    ''' <summary>
    ''' Collection and SortedCollection return the same object, so the clipboard has no separate
    ''' sort order.
    ''' </summary>
    Public ReadOnly Property Collection() As IPACTwareProjectNodeCollection Implements PWID.IPACTwareProject.Collection
        Get
            Collection = m_ProjectCollection
        End Get
    End Property
	
	Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject.ConnectNode
        ConnectNode = False
    End Function
    
    Public Function DisconnectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject.DisconnectNode
        DisconnectNode = True

        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwareProject.Changed
        Get
            Changed = False
        End Get
    End Property
    
    ' *****************************************************************
    ' * Downloads at a project node a complextype into the project instance
    ' * Parameters:
    ' *    id   : the id of the projectnode
    ' *    childsflag : if true, the childs come aswell
    ' * Return
    ' *    True : if the type is downloaded
    ' *
    ' * Sideeffects
    ' *    If called from the system, events are raised
    ' *****************************************************************
    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject.DownloadNode
        Try
            modDebug.TraceIn()
            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    ''' <summary>
    ''' An unknown id raises in Item; that is swallowed and Nothing is returned.
    ''' </summary>
    Public Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode Implements PWID.IPACTwareProject.GetProjectNode
        Try
            modDebug.TraceIn()

            Try
                GetProjectNode = m_ProjectCollection.Item(id)
            Catch ex As Exception
            End Try

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function GetProjectNodeByTag(ByVal Tagname As String) As IPACTwareProjectNode Implements PWID.IPACTwareProject.GetProjectNodeByTag
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function LockProject() As Boolean Implements PWID.IPACTwareProject.LockProject
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Fixed name for every instance.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements PWID.IPACTwareProject.Name
        Get
            Name = "<CLIPBOARD>"
        End Get
    End Property
    
    Public ReadOnly Property SortedCollection() As IPACTwareProjectNodeCollection Implements PWID.IPACTwareProject.SortedCollection
        Get
            SortedCollection = m_ProjectCollection
        End Get
    End Property
    
    ' reserved for user functions
    Public Sub ReleaseProjectNode(ByVal id As String) Implements PWID.IPACTwareProject.ReleaseProjectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Sub
    
    Public Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject.RemoveProjectNode
        RemoveProjectNode = True

        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function UnLockProject() As Boolean Implements PWID.IPACTwareProject.UnLockProject
        UnLockProject = True

        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements PWID.IPACTwareProject.UploadNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean Implements PWID.IPACTwareProject.MoveProjectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function SaveProjectNode(ByVal id As String) As Boolean Implements PWID.IPACTwareProject.SaveProjectNode
        Try
            modDebug.TraceIn()

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    ''' <summary>
    ''' The verbose IPACTwareProject4 overloads return False with no action, while DisconnectNode
    ''' without verbose returns True.
    ''' </summary>
    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.ConnectNode
        Return False
    End Function
    
    Public Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DisconnectNode
        Return False
    End Function
    
    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.DownloadNode
        Return False
    End Function
    
    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements PWID.IPACTwareProject4.UploadNode
        Return False
    End Function
    
    Public Function ExchangeProjectNode(ByVal projectnodeid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean Implements PWID.IPACTwareProject4.ExchangeProjectNode
        Return False
    End Function
    
    Public Event ExchangeProjectNodeAllowed As PWID.ExchangeProjectNodeAllowedEventHandler Implements PWID.IPACTwareProject4.ExchangeProjectNodeAllowed
    Public Event OnConnectNode As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProject4.OnConnectNode
    Public Event OnDisconnectNode As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProject4.OnDisconnectNode
    Public Event OnDownloadNode As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProject4.OnDownloadNode
    Public Event OnExchangeProjectNode As PWID.OnExchangeProjectNodeEventHandler Implements PWID.IPACTwareProject4.OnExchangeProjectNode
    Public Event OnSortProjectNodes As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProject4.OnSortProjectNodes
    Public Event OnUploadNode As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProject4.OnUploadNode
    
    Public Function SortProjectNodes(ByVal id As String, ByVal ascending As Boolean) As Boolean Implements PWID.IPACTwareProject4.SortProjectNodes
        Return False
    End Function
    
    ''' <summary>
    ''' Reports True without doing anything.
    ''' </summary>
    Public Function TriggerProjectChange() As Boolean Implements PWID.IPACTwareProject3.TriggerProjectChange
        Return True
    End Function
    
    Public Function AddEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.AddEventSink3
        Dim sinkdesc As PWID.IPACTwareDescriptor

        AddEventSink3 = False

        Try
            modDebug.TraceIn()

            ' After Dispose the sink lists are Nothing, so registration then returns False instead
            ' of raising.
            If Not m_CallbackCol3 Is Nothing Then
                sinkdesc = sink
                AddEventSink3 = m_CallbackCol3.Add(sink, sinkdesc.id)
                If Not AddEventSink3 Then
                    ' Already connected, do not generate error
                    Call ShowData(PROT_ERROR, "Eventsink already defined! (" & sinkdesc.id & ")")
                End If
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    Public Function RemoveEventSink3(ByVal sink As PWID.IPACTwareProjectEvents3) As Boolean Implements PWID.IPACTwareProject3.RemoveEventSink3
        Dim sinkdesc As PWID.IPACTwareDescriptor

        RemoveEventSink3 = False

        Try
            modDebug.TraceIn()

            If Not m_CallbackCol3 Is Nothing Then
                sinkdesc = sink
                ' Unlike RemoveEventSink, the result is what the collection's Remove returns.
                RemoveEventSink3 = m_CallbackCol3.Remove(sinkdesc.id)
            End If

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Replaces the clipboard content with a copy of node's subtree; passing Nothing only empties
    ''' it. Returns True once the selection is updated, and False if any step raised.
    ''' </summary>
    Public Function AddProjectNode(ByVal node As IPACTwareProjectNode) As Boolean Implements IPACTwareProjectInt.AddProjectNode
        Dim c1 As Integer
        Dim c2 As Integer
        Dim sink As PWID.IPACTwareProjectEvents
        Dim sink3 As PWID.IPACTwareProjectEvents3
        
        AddProjectNode = False

        Try
            modDebug.TraceIn()

            ' Clear clipoard
            For c2 = m_ProjectCollection.Count To 1 Step -1

                ' Each node is announced to both sink lists before it leaves the collection, each
                ' call with a fresh reference id.
                For c1 = 1 To m_CallbackCol.Count
                    sink = m_CallbackCol.Item(c1)
                    Call sink.OnRemoveProjectNode(clsGuid.GetGuid, CType(m_ProjectCollection.Item(c2), PWID.IPACTwareDescriptor).id)
                Next c1

                For c1 = 1 To m_CallbackCol3.Count
                    sink3 = m_CallbackCol3.Item(c1)
                    Call sink3.OnRemoveProjectNode(clsGuid.GetGuid, CType(m_ProjectCollection.Item(c2), PWID.IPACTwareDescriptor).id, True)
                Next c1

                ' The outer loop counts down, so removing item c2 never shifts items still to be
                ' visited; with three nodes the order is 3, 2, 1.
                m_ProjectCollectionInt.Remove(m_ProjectCollection.Item(c2))

            Next c2

            ' A Nothing node leaves the clipboard empty.
            If Not node Is Nothing Then
                AddClipboardNode(node, Nothing)
            End If

            ' Item 1 is selected when anything was copied; with an empty clipboard the selection
            ' is cleared so it does not refer to a removed node.
            If m_ProjectCollection.Count > 0 Then
                PWBO.SelectedClipboardNode = m_ProjectCollection.Item(1)
            Else
                PWBO.SelectedClipboardNode = Nothing
            End If
            AddProjectNode = True

            modDebug.TraceOut()
        Catch ex As Exception
            Call ShowExeption(ex)
        End Try
    End Function

    Public Sub New()
        MyBase.New()
        m_CallbackCol = New PWUtil4.clsCollection
        m_CallbackCol3 = New PWUtil4.clsCollection
        m_ProjectCollectionInt = New clsProjectNodeCollection
        ' Both fields name the same collection, so adds through one are visible through the other.
        m_ProjectCollection = m_ProjectCollectionInt
    End Sub

    ''' <summary>
    ''' ende is set True on every path, so each call drops the sink lists and the collection
    ''' reference and returns True. Later AddEventSink3 and RemoveEventSink3 calls then return
    ''' False.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ende As Boolean

        ' MaxPenalty
        ende = False
        ' This assignment overrides the False above, so the release below runs whatever disposing
        ' is.
        ende = True

        If ende Then
            m_CallbackCol = Nothing
            m_CallbackCol3 = Nothing
            m_ProjectCollection = Nothing
        End If

        Return ende
    End Function
End Class
