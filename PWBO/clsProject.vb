' Keeps the project's node collection and sits between the device objects, the database and the
' project event sinks. Device callbacks (OnCreateNode, OnDeleteNode, OnMoveNode) and node
' callbacks (OnConnect, OnDownload, OnUpload, OnChangeState) update the collection and are passed
' on to two sink lists, m_CallbackCol and m_CallbackCol3. For most node events the first list
' hears only of successes, while the second list also gets the success flag. Adds and removals
' carry a caller refid: m_AddRefIdCol and m_DelRefIdCol hold pending requests so that the later
' callback can report that refid. A change flag follows node change states and database load and
' save, and every flip of it is sent to the sinks. Between StartProjectLoad and EndProjectLoad,
' add notifications are queued and then replayed in order.
Imports PWUtil4
Imports PWID
Imports System.Windows.Forms


''' <summary>
''' Project enthält alle Projectknoten
''' </summary>
Public Class clsProject : Inherits clsPWBase
    Implements IPACTwareProject4
    Implements IPACTwareProject3
    Implements IPACTwareDeviceEvents
    Implements IPACTwareDeviceEvents2
    Implements IPACTwareProjectNodeEvents
    Implements IPACTwareDatabaseEvents
    Implements IPACTwareProjectNodeIntEvents
    Implements IPACTwareProjectNodeIntEvents2

    ' Privates
    Private m_ProjectCollectionInt As clsProjectNodeCollection ' reference auf die Interne Collection
    ''' <summary>
    ''' The constructor points this at the same object as m_ProjectCollectionInt. Lookups,
    ''' Collection and SortedCollection read through it, while node adds and removals go through the
    ''' internal field, so both views change together as long as they stay one object.
    ''' </summary>
    Private m_ProjectCollection As IPACTwareProjectNodeCollection ' refrence auf die öffentlich Collection in ienem Spezialfall kann diese sich zwischendurch ändern, falls man z.B. nach einem namen sortiert projectcollection.sorted()
    ''' <summary>
    ''' Pending adds as "parentid,catalogueid,refid" strings. An entry is consumed by
    ''' OnCreateNode, or by AddProjectNode when CreateNode fails.
    ''' </summary>
    Private m_AddRefIdCol As clsCollection ' Collection mit allen Refids welche es zu einem Addnode ausgelöst haben
    ''' <summary>
    ''' Maps a node id (the key) to the refid of the removal request that covers it. NodeDestroyed
    ''' reads and drops the entry, so the removal notice carries the requester's refid.
    ''' </summary>
    Private m_DelRefIdCol As clsCollection ' Collection mit allen RefIDs welche es zu einem delnode ausgelöst haben
    ''' <summary>
    ''' Only changed through the ProjectName setter, which notifies the sinks when the value
    ''' differs.
    ''' </summary>
    Private m_ProjectName As String
    ''' <summary>
    ''' Change flag as seen by the sinks. It is only written through SetChangeFlag, which notifies
    ''' the sinks on every flip.
    ''' </summary>
    Private m_Changed As Boolean
    ''' <summary>
    ''' Marks a structural change (add, remove, move, created node) since the last load or save.
    ''' While it is True, SaveProjectNode never clears m_Changed, even if every node has been saved.
    ''' </summary>
    Private m_ProjectChanged As Boolean
    ''' <summary>
    ''' Keyed by each sink's descriptor id, so one id can be registered only once.
    ''' DoTransactionStart and DoTransactionEnd also walk this list for sinks that take transaction
    ''' events.
    ''' </summary>
    Private m_CallbackCol As clsCollection ' Collection mit allen registrierten eventsinks
    ''' <summary>
    ''' Holds the sinks whose notifications include a success flag. For connect, disconnect, add and
    ''' move these sinks are told of failures too, while m_CallbackCol only hears of successes.
    ''' </summary>
    Private m_CallbackCol3 As clsCollection ' Collection mit allen registrierten eventsinks
    ''' <summary>
    ''' Set only between StartProjectLoad and EndProjectLoad. While it is set,
    ''' DoOnAddProjectNodeCallback stores each add notification here instead of sending it.
    ''' </summary>
    Private m_ProjectLoadDeferredCallbackCol As clsCollection ' Hilfsvariable um zu sichern dass die NeuDaten so gemeldet werden als hätte es vorab die DeletedateMeldungen für die in OnLoad aktuell gültigen daten gegeben.

    ' Events
    Private Event OnConnectNode(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs) Implements IPACTwareProject.OnConnectNode

    Private Event OnDisconnectNode(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs) Implements IPACTwareProject.OnDisconnectNode
    Private Event OnDownloadNode(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs) Implements IPACTwareProject.OnDownloadNode
    Private Event OnUploadNode(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs) Implements IPACTwareProject.OnUploadNode
    Private Event OnSortProjectNodes(ByVal sender As Object, ByVal e As IProjectNodeActionEventArgs) Implements IPACTwareProject.OnSortProjectNodes
    ''' <summary>
    ''' Raised by ExchangeProjectNode before the device does any work. A handler vetoes the exchange
    ''' through the Allowed value of the argument.
    ''' </summary>
    Public Event ExchangeProjectNodeAllowed(ByVal sender As Object, ByVal e As IExchangeProjectNodeAllowedEventArgs) Implements IPACTwareProject.ExchangeProjectNodeAllowed
    ''' <summary>
    ''' Relayed from every device object's event of the same name by
    ''' DeviceObject_OnExchangeProjectNode, with this project as sender.
    ''' </summary>
    Public Event OnExchangeProjectNode(ByVal sender As Object, ByVal e As IOnExchangeProjectNodeEventArgs) Implements IPACTwareProject.OnExchangeProjectNode

    ' Interne Eventmethoden. gedacht um aus den Internen Helpern den Eventtriggern zu nutzen

    Friend Sub StartProjectLoad()
        ' A new queue replaces any previous one. A second call before EndProjectLoad drops the
        ' entries queued so far without replaying them.
        m_ProjectLoadDeferredCallbackCol = New clsCollection
    End Sub

    ''' <summary>
    ''' Replays the add notifications that were queued while loading, so sinks hear of them only
    ''' once the load is finished.
    ''' </summary>
    Friend Sub EndProjectLoad()
        If m_ProjectLoadDeferredCallbackCol IsNot Nothing Then
            Dim data As clsProjectnodeCallbackDataSet
            Dim pcol As clsCollection
            ' The queue is detached and the field cleared before the replay.
            ' DoOnAddProjectNodeCallback then sees no queue and notifies the sinks directly;
            ' otherwise each replayed entry would just be queued again.
            pcol = m_ProjectLoadDeferredCallbackCol
            m_ProjectLoadDeferredCallbackCol = Nothing
            ' Entries are replayed in arrival order. Three nodes created during a load give three
            ' add notifications in the order of their creation.
            For i = 1 To pcol.Count
                data = pcol.Item(i)
                DoOnAddProjectNodeCallback(data.Refid, data.PrjNodeId, data.Success)
                ' Each data set is disposed once its notification has gone out.
                data.Dispose()
            Next
            pcol = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Erklärt intern eine node als nicht mehr längerexistent. Wird nach dem kompletten löschen von
    ''' allen eventschinks meist vom Destructor der node gerufen.
    ''' </summary>
    ''' <param name="node">Die zu entfernende </param>
    ''' <param name="disposeflag">Gibt an ob wenn möglich die node mit Dispose() vernichtet werden kann</param>
    ''' <remarks>Wird real vom Destructor einer projectnode gerufen.</remarks>
    Friend Sub NodeDestroyed(ByVal node As IPACTwareProjectNode, ByVal disposeflag As Boolean)
        ' Tells every sink that the node is gone, with the refid of the removal request. It then
        ' unhooks the node from this project, drops it from the internal collection and the plant,
        ' and disposes it when asked to. OnDeleteNode calls it with disposeflag False.
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        ' The node id is looked up in m_DelRefIdCol. An empty result counts as no registered
        ' request: nothing is removed from m_DelRefIdCol and the sinks get an empty refid.
        Dim refid As String = If(node Is Nothing, "", m_DelRefIdCol.Item(CType(node, IPACTwareDescriptor).id, ""))
        If refid <> "" Then m_DelRefIdCol.Remove(CType(node, IPACTwareDescriptor).id)

        If node IsNot Nothing Then
            ' Alle Eventsinks mitteilen
            For i = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(i)
                ' Sinks in m_CallbackCol get the refid and the node id.
                If callback IsNot Nothing Then callback.OnRemoveProjectNode(refid, CType(node, IPACTwareDescriptor).id)
            Next
            For i = 1 To m_CallbackCol3.Count
                callback3 = m_CallbackCol3.Item(i)
                ' Sinks in m_CallbackCol3 get the same pair plus True, since only successful
                ' deletes reach this method.
                If callback3 IsNot Nothing Then callback3.OnRemoveProjectNode(refid, CType(node, IPACTwareDescriptor).id, True)
            Next
            ' Undoes both registrations that OnCreateNode made, so the destroyed node no longer
            ' calls back into this project.
            node.RemoveEventSink(CType(Me, IPACTwareProjectNodeEvents))
            CType(node, IPACTwareProjectNodeInt).RemoveEventSink(Me)
            ' Removal from the internal collection also takes the node out of m_ProjectCollection
            ' while both fields are the same object.
            m_ProjectCollectionInt.Remove(node)
        End If
        ' Runs even for a Nothing node, with an empty refid.
        CType(PWBO3.Plant, clsPlant).RemoveProjectNode(refid, node)
        ' Exceptions from the node's Dispose are swallowed, so one failing node cannot stop the
        ' removal. A full garbage collection follows each disposing call.
        If disposeflag Then
            If TypeOf node Is IDisposable Then
                Try
                    CType(node, IDisposable).Dispose()
                Catch e As Exception

                End Try
            End If
            System.GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Removes every node of the project under one shared refid, with deletepermanent False.
    ''' Returns the helper's result.
    ''' </summary>
    Friend Function RemoveAllNodes() As Boolean
        Dim clipcol As clsCollection
        Dim i As Integer
        Dim node As IPACTwareProjectNode
        Dim refid As String


        RemoveAllNodes = False
        clipcol = New clsCollection
        ' One fresh GUID serves as the refid for the whole batch, so every removal notice from
        ' this call carries the same refid.
        refid = clsGuid.GetGuid
        ' Walks from the last node to the first and registers each node id under the shared refid
        ' before the helper starts, so NodeDestroyed can find the entry when the node goes.
        For i = PWBO.Project.Collection.Count To 1 Step -1
            node = PWBO.Project.Collection.Item(i)
            m_DelRefIdCol.Add(refid, CType(node, IPACTwareDescriptor).id)
            clipcol.Add(node)
        Next
        RemoveAllNodes = clsProjectRemoveNodeHelper.Start(clipcol, refid, False)

    End Function

    ''' <summary>
    ''' Registers the refid for the node's id before the removal helper runs, so NodeDestroyed can
    ''' report it. Returns what the helper returns.
    ''' </summary>
    Friend Function RemoveNode(ByVal prjnode As IPACTwareProjectNode, ByVal refid As String, ByVal deletepermanent As Boolean) As Boolean
        Dim clipcol As clsCollection

        RemoveNode = False
        clipcol = New clsCollection
        m_DelRefIdCol.Add(refid, CType(prjnode, IPACTwareDescriptor).id)
        clipcol.Add(prjnode)
        RemoveNode = clsProjectRemoveNodeHelper.Start(clipcol, refid, deletepermanent)
    End Function


    Friend WriteOnly Property ProjectName() As String
        Set(ByVal value As String)
            Dim callback As IPACTwareProjectEvents
            Dim callback3 As IPACTwareProjectEvents3
            Dim i As Long
            ' Sinks are told only when the name really changes. Setting the same name twice sends
            ' one notification.
            If m_ProjectName <> value Then
                m_ProjectName = value
                For i = 1 To m_CallbackCol.Count
                    callback = m_CallbackCol.Item(i)
                    If callback IsNot Nothing Then callback.OnProjectNameChanged(m_ProjectName)
                Next
                For i = 1 To m_CallbackCol3.Count
                    callback3 = m_CallbackCol3.Item(i)
                    If callback3 IsNot Nothing Then callback3.OnProjectNameChanged(m_ProjectName)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sinks hear only of flips. SetChangeFlag(True) called twice in a row sends a single
    ''' OnChanged(True).
    ''' </summary>
    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        Dim i As Long
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        If flag <> m_Changed Then
            m_Changed = flag
            For i = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(i)
                If callback IsNot Nothing Then callback.OnChanged(m_Changed)
            Next
            For i = 1 To m_CallbackCol3.Count
                callback3 = m_CallbackCol3.Item(i)
                If callback3 IsNot Nothing Then callback3.OnChanged(m_Changed)
            Next
        End If
    End Sub

    Friend Sub TriggerChange()
        Dim i As Integer
        Dim prjnode As IPACTwareProjectNode
        Dim state As PACTwareEnumNodeChangeState
        For i = 1 To m_ProjectCollection.Count
            prjnode = m_ProjectCollection.Item(i)
            state = prjnode.ChangeState
        Next
    End Sub

    ''' <summary>
    ''' Collects all descendants of clipboardnode: first every direct child, then each child's
    ''' subtree by recursion. With children A and B, where A has child A1, the order is A, B, A1, so
    ''' a node always comes after its parent.
    ''' </summary>
    Private Sub AddToClipCol(ByVal clipcol As clsCollection, ByVal clipboardnode As IPACTwareProjectNode)
        Dim i As Integer
        For i = 1 To clipboardnode.Childs.Count
            clipcol.Add(clipboardnode.Childs.Item(i))
        Next

        For i = 1 To clipboardnode.Childs.Count
            AddToClipCol(clipcol, (clipboardnode.Childs.Item(i)))
        Next
    End Sub

    ''' <summary>
    ''' Stellt fest ob eine Katalogdefinition als Parent der vorgegebenen Projectktnode möglich ist.
    ''' </summary>
    ''' <param name="catalognod">Kanitidat der Catalogdefinition des zu testenden knotens</param>
    ''' <param name="parentnod">kandidat für einen Parentknoten</param>
    ''' <returns>True wenn es passt.</returns>
    Private Function IsValidParent(ByVal catalognod As IPACTwareCatalogueNode, ByVal parentnod As IPACTwareProjectNode) As Boolean
        Dim i As Long
        Dim j As Long
        Dim found As Boolean = False

        Dim requ As IPACTwareProtocolCollection = Nothing
        Dim supp As IPACTwareProtocolCollection = Nothing

        If parentnod Is Nothing Then ' Es gibt kein parent in der Prjokktansicht, Wenn der Catnode auch keine abhänigkeit hat ist er möglich
            ' A node with no required protocols passes here, but fails under any parent, because
            ' the loops below then find no match.
            found = (catalognod.RequiredProtocols.Count = 0)
        Else                        ' Sehr wohl gibt es einen Project parent..
            requ = catalognod.RequiredProtocols
            supp = parentnod.CatalogueObject.SupportedProtocols
            found = False
            ' Example: the catalogue node requires {X}, the parent supports {Y, X}. At i = 2, j =
            ' 1 the ids match and found is True.
            For i = 1 To supp.Count
                For j = 1 To requ.Count
                    If supp.Item(i).Id = requ.Item(j).Id Then
                        found = True
                        Exit For
                    End If
                Next
                ' The inner Exit For only leaves the j loop. This check ends the outer loop too.
                If found Then Exit For
            Next
        End If
        Return found
    End Function

    ''' <summary>
    ''' Asks every sink whether the node may be disconnected. The first False stops the poll. The
    ''' m_CallbackCol3 sinks are asked only when all sinks in m_CallbackCol agreed, and with no
    ''' sinks at all the answer is True.
    ''' </summary>
    Friend Function DisconnectNodeValid(ByVal node As IPACTwareProjectNode) As Boolean
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim nodeid As String
        DisconnectNodeValid = False
        DisconnectNodeValid = True
        nodeid = CType(node, IPACTwareDescriptor).id
        For i = 1 To m_CallbackCol.Count
            callback = m_CallbackCol.Item(i)
            If callback IsNot Nothing Then
                DisconnectNodeValid = callback.DisconnectNodeValid(nodeid)
                If Not DisconnectNodeValid Then Exit For
            End If
        Next
        If DisconnectNodeValid Then
            For i = 1 To m_CallbackCol3.Count
                callback3 = m_CallbackCol3.Item(i)
                If callback3 IsNot Nothing Then
                    DisconnectNodeValid = callback3.DisconnectNodeValid(nodeid)
                    If Not DisconnectNodeValid Then Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Same poll as DisconnectNodeValid, for removal: the refid of the request is passed through to
    ''' each sink. The first False stops the poll, and with no sinks the answer is True.
    ''' </summary>
    Friend Function RemoveProjectNodeValid(ByVal refid As String, ByVal node As IPACTwareProjectNode) As Boolean
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim nodeid As String
        RemoveProjectNodeValid = False
        RemoveProjectNodeValid = True
        nodeid = CType(node, IPACTwareDescriptor).id
        For i = 1 To m_CallbackCol.Count
            callback = m_CallbackCol.Item(i)
            If callback IsNot Nothing Then
                RemoveProjectNodeValid = callback.RemoveProjectNodeValid(refid, nodeid)
                If Not RemoveProjectNodeValid Then Exit For
            End If
        Next
        If RemoveProjectNodeValid Then
            For i = 1 To m_CallbackCol3.Count
                callback3 = m_CallbackCol3.Item(i)
                If callback3 IsNot Nothing Then
                    RemoveProjectNodeValid = callback3.RemoveProjectNodeValid(refid, nodeid)
                    If Not RemoveProjectNodeValid Then Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Sinks in m_CallbackCol hear only of a successful connect, while m_CallbackCol3 sinks always
    ''' get the result. OnConnectNode is raised last with a status.
    ''' </summary>
    Friend Sub DoOnConnectNode(ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal usercancel As Boolean)
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim e As clsProjectNodeActionEventArgs
        Dim nodeid As String
        nodeid = node.id
        If success Then
            For i = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(i)
                If callback IsNot Nothing Then callback.OnConnectNode(nodeid)
            Next
        End If
        For i = 1 To m_CallbackCol3.Count
            callback3 = m_CallbackCol3.Item(i)
            If callback3 IsNot Nothing Then
                callback3.OnConnectNode(nodeid, success)
            End If
        Next

        ' Success wins over usercancel. success False with usercancel True gives ID_USERABORT, and
        ' both False give ID_FAILED.
        Dim successstatus As PACTwareEnumSuccess
        If success Then
            successstatus = PACTwareEnumSuccess.ID_OK
        ElseIf usercancel Then
            successstatus = PACTwareEnumSuccess.ID_USERABORT
        Else
            successstatus = PACTwareEnumSuccess.ID_FAILED
        End If
        e = New clsProjectNodeActionEventArgs(node, successstatus)
        ' The event argument is disposed when the handlers return, so a handler must not keep it.
        Using e
            RaiseEvent OnConnectNode(Me, e)
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as DoOnConnectNode. Sinks in m_CallbackCol hear only of successes, and
    ''' m_CallbackCol3 sinks always get the success flag before OnDisconnectNode is raised.
    ''' </summary>
    Friend Sub DoOnDisconnectNode(ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal usercancel As Boolean)
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim e As clsProjectNodeActionEventArgs
        Dim nodeid As String
        nodeid = node.id
        If success Then
            For i = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(i)
                If callback IsNot Nothing Then callback.OnDisconnectNode(nodeid)
            Next
        End If
        For i = 1 To m_CallbackCol3.Count
            callback3 = m_CallbackCol3.Item(i)
            If callback3 IsNot Nothing Then
                callback3.OnDisconnectNode(nodeid, success)
            End If
        Next

        Dim successstatus As PACTwareEnumSuccess
        If success Then
            successstatus = PACTwareEnumSuccess.ID_OK
        ElseIf usercancel Then
            successstatus = PACTwareEnumSuccess.ID_USERABORT
        Else
            successstatus = PACTwareEnumSuccess.ID_FAILED
        End If
        e = New clsProjectNodeActionEventArgs(node, successstatus)
        Using e
            RaiseEvent OnDisconnectNode(Me, e)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike connect and disconnect, both sink lists are told of a download whatever its outcome,
    ''' each with the success flag.
    ''' </summary>
    Friend Sub DoOnDownloadNode(ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal usercancel As Boolean)
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim e As clsProjectNodeActionEventArgs
        Dim nodeid As String
        nodeid = node.id
        For i = 1 To m_CallbackCol.Count
            callback = m_CallbackCol.Item(i)
            If callback IsNot Nothing Then callback.OnDownloadNode(nodeid, success)
        Next
        For i = 1 To m_CallbackCol3.Count
            callback3 = m_CallbackCol3.Item(i)
            If callback3 IsNot Nothing Then
                callback3.OnDownloadNode(nodeid, success)
            End If
        Next

        Dim successstatus As PACTwareEnumSuccess
        If success Then
            successstatus = PACTwareEnumSuccess.ID_OK
        ElseIf usercancel Then
            successstatus = PACTwareEnumSuccess.ID_USERABORT
        Else
            successstatus = PACTwareEnumSuccess.ID_FAILED
        End If
        e = New clsProjectNodeActionEventArgs(node, successstatus)
        Using e
            RaiseEvent OnDownloadNode(Me, e)
        End Using
    End Sub

    ''' <summary>
    ''' Like DoOnDownloadNode: both sink lists get the upload result with its flag, then
    ''' OnUploadNode is raised with the derived status.
    ''' </summary>
    Friend Sub DoOnUploadNode(ByVal node As IPACTwareDescriptor, ByVal success As Boolean, ByVal usercancel As Boolean)
        Dim i As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Dim e As clsProjectNodeActionEventArgs
        Dim nodeid As String
        nodeid = node.id
        For i = 1 To m_CallbackCol.Count
            callback = m_CallbackCol.Item(i)
            If callback IsNot Nothing Then callback.OnUploadNode(nodeid, success)
        Next
        For i = 1 To m_CallbackCol3.Count
            callback3 = m_CallbackCol3.Item(i)
            If callback3 IsNot Nothing Then
                callback3.OnUploadNode(nodeid, success)
            End If
        Next

        Dim successstatus As PACTwareEnumSuccess
        If success Then
            successstatus = PACTwareEnumSuccess.ID_OK
        ElseIf usercancel Then
            successstatus = PACTwareEnumSuccess.ID_USERABORT
        Else
            successstatus = PACTwareEnumSuccess.ID_FAILED
        End If
        e = New clsProjectNodeActionEventArgs(node, successstatus)
        Using e
            RaiseEvent OnUploadNode(Me, e)
        End Using
    End Sub

    ''' <summary>
    ''' Single point through which add results reach the sinks. While a project load is running, the
    ''' result is queued for EndProjectLoad instead of being sent.
    ''' </summary>
    Private Sub DoOnAddProjectNodeCallback(ByVal refid As String, ByVal nodeid As String, ByVal success As Boolean)

        If m_ProjectLoadDeferredCallbackCol IsNot Nothing Then
            m_ProjectLoadDeferredCallbackCol.Add(New clsProjectnodeCallbackDataSet(refid, nodeid, success))
        Else
            Dim i As Integer
            Dim callback3 As IPACTwareProjectEvents3
            Dim callback As IPACTwareProjectEvents
            ' Sinks in m_CallbackCol hear only of successful adds. m_CallbackCol3 sinks are told
            ' of failures too, which AddProjectNode reports with an empty node id.
            If success Then
                For i = 1 To m_CallbackCol.Count
                    callback = m_CallbackCol.Item(i)
                    If callback IsNot Nothing Then
                        callback.OnAddProjectNode(refid, nodeid)
                    End If
                Next
            End If
            For i = 1 To m_CallbackCol3.Count
                callback3 = m_CallbackCol3.Item(i)
                If callback3 IsNot Nothing Then
                    callback3.OnAddProjectNode(refid, nodeid, success)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a fresh GUID as the invoke id and passes it to each sink in m_CallbackCol that takes
    ''' transaction events. m_CallbackCol3 sinks are not included. Once Dispose has cleared
    ''' m_CallbackCol, the result is an empty string and no sink is called.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim item As Object

        DoTransactionStart = ""
        If m_CallbackCol IsNot Nothing Then
            DoTransactionStart = clsGuid.GetGuid
            For Each item In m_CallbackCol
                If TypeOf item Is IPACTwareTransactionEvents Then
                    CType(item, IPACTwareTransactionEvents).OnTransactionStart(DoTransactionStart)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Counterpart of DoTransactionStart. Callers pass back the invoke id they got from it, so
    ''' sinks can pair start and end.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim item As Object

        If m_CallbackCol IsNot Nothing Then
            For Each item In m_CallbackCol
                If TypeOf item Is IPACTwareTransactionEvents Then
                    CType(item, IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Registers a sink under its descriptor id, so the sink must also implement the descriptor
    ''' interface.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean Implements IPACTwareProject.AddEventSink
        AddEventSink = True
        Try
            TraceIn()
            Dim sinkdesc As IPACTwareDescriptor
            sinkdesc = CType(sink, IPACTwareDescriptor)
            Try
                ' A second sink with an id already present is rejected, whether Add returns False
                ' or throws. The result is then False and an error line is logged.
                AddEventSink = m_CallbackCol.Add(sink, sinkdesc.id)
            Catch ex As Exception
                AddEventSink = False

            End Try
            If Not AddEventSink Then
                ShowData(PROT_ERROR, "Eventsink already defined! (" & sinkdesc.id & ")")
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function RemoveEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean Implements IPACTwareProject.RemoveEventSink
        RemoveEventSink = True
        Try
            TraceIn()
            Dim sinkdesc As IPACTwareDescriptor
            sinkdesc = CType(sink, IPACTwareDescriptor)
            Try
                ' Any exception from Remove is swallowed.
                m_CallbackCol.Remove(sinkdesc.id)
                RemoveEventSink = True
            Catch ex As Exception

            End Try
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' Validates where the new node may go and lets the sinks veto the add. It then either asks the
    ''' catalogue node's device to create a node, or copies a clipboard subtree into the project.
    ''' The sinks' add notification for a created node comes through OnCreateNode, which consumes
    ''' the pending entry stored here.
    ''' </summary>
    Public Function AddProjectNode(ByVal parentid As String, ByVal clipboardid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean Implements IPACTwareProject.AddProjectNode
        Dim oldcursor As Cursor
        AddProjectNode = True
        ' The old cursor is restored at the end. The Catch does not rethrow, so the cursor comes
        ' back even after an exception.
        oldcursor = Cursor.Current
        Dim i As Integer
        Dim j As Integer
        Dim callback As IPACTwareProjectEvents
        Dim callback3 As IPACTwareProjectEvents3
        Try
            Dim cataloguenode As IPACTwareCatalogueNode
            Dim catalognodeid As String
            Dim projecttreenode As IPACTwareProjectNode
            Dim projectnodeid As String
            Dim projectnode As IPACTwareProjectNode
            Dim projectparentnode As IPACTwareProjectNode
            Dim clipnodes As clsCollection
            Dim copiedids As clsCollection

            TraceIn()
            projecttreenode = Nothing
            projectparentnode = Nothing
            cataloguenode = Nothing
            projectnodeid = ""
            Dim requ As IPACTwareProtocolCollection = Nothing
            Dim supp As IPACTwareProtocolCollection = Nothing
            catalognodeid = ""
            Cursor.Current = Cursors.WaitCursor

            ' An empty parentid means the top level. An id that cannot be found fails the request.
            If parentid <> "" Then
                ' Das projectnode parent frst mal finden
                Try
                    projectparentnode = m_ProjectCollection.Item(parentid)
                Catch ex As Exception
                    AddProjectNode = False
                End Try
            End If

            If AddProjectNode Then
                If catalogueid <> "" Then          ' Catnode Vorgabe
                    Try
                        cataloguenode = PWBO.Catalogue.Item(catalogueid)
                    Catch ex1 As Exception
                        AddProjectNode = False
                    End Try
                    ' Tests the requested parent first. If it does not fit, the loop climbs past
                    ' invisible ancestors and tests once more at the first visible ancestor, or at
                    ' the top level when none is left.
                    If AddProjectNode Then
                        i = 0
                        Do
                            ' Trace: on the first pass i = 0, so the requested parent is tested
                            ' whether visible or not, and i becomes 1. Later passes test only a
                            ' visible ancestor or Nothing, which makes i 2 and ends the loop.
                            ' Requested P fails, its parent H is invisible, H's parent V is
                            ' visible: P and V are tested and H is skipped.
                            AddProjectNode = (i = 0)
                            If Not AddProjectNode Then AddProjectNode = projectparentnode Is Nothing
                            If Not AddProjectNode Then AddProjectNode = projectparentnode.Visible
                            If AddProjectNode Then i += 1
                            ' gefunden ?
                            If AddProjectNode Then
                                AddProjectNode = IsValidParent(cataloguenode, projectparentnode)
                                If AddProjectNode Then Exit Do
                            End If
                            ' aufsteigen 
                            If projectparentnode Is Nothing Then Exit Do
                            Try
                                ' A node without parents throws here and becomes Nothing, which
                                ' means the top level for the next test.
                                projectparentnode = projectparentnode.Parents.Item(1)
                            Catch ex As Exception
                                projectparentnode = Nothing
                            End Try

                        Loop While i < 2
                    End If
                Else
                    ' A clipboard source takes its catalogue definition from the clipboard node
                    ' and is tested only against the requested parent, with no climbing.
                    If clipboardid <> "" Then ' clipboardknoten vorgabeid
                        Try
                            projecttreenode = PWBO.Clipboard.Collection.Item(clipboardid)
                        Catch ex1 As Exception
                            AddProjectNode = False
                        End Try
                        ' A failed clipboard lookup leaves projecttreenode Nothing, so the
                        ' catalogue node is Nothing and the add fails.
                        cataloguenode = projecttreenode?.CatalogueObject
                        If cataloguenode Is Nothing Then
                            AddProjectNode = False
                        ElseIf parentid = "" Then
                            AddProjectNode = (cataloguenode.RequiredProtocols.Count = 0)
                        Else
                            ' Same protocol match as IsValidParent: any required protocol id must
                            ' appear among the parent's supported ones.
                            requ = cataloguenode.RequiredProtocols
                            supp = projectparentnode.CatalogueObject.SupportedProtocols
                            AddProjectNode = False
                            For i = 1 To supp.Count
                                For j = 1 To requ.Count
                                    If supp.Item(i).Id = requ.Item(j).Id Then
                                        AddProjectNode = True
                                        Exit For
                                    End If
                                Next
                                If AddProjectNode Then Exit For
                            Next
                        End If
                    End If
                End If
            End If

            ' The sinks see the original parentid, even when the climb above settled on an
            ' ancestor. OnCreateNode later matches the parent the device reports back against that
            ' same original id.
            If AddProjectNode Then
                ' vorbereitende Callbacks für das project initiieren
                catalognodeid = CType(cataloguenode, IPACTwareDescriptor).id
                For i = 1 To m_CallbackCol.Count
                    callback = m_CallbackCol.Item(i)
                    If callback IsNot Nothing Then
                        ' The first sink that refuses ends the poll. The m_CallbackCol3 sinks are
                        ' asked only if all sinks in m_CallbackCol agreed.
                        AddProjectNode = callback.AddProjectNodeValid(refid, parentid, catalognodeid)
                        If Not AddProjectNode Then Exit For
                    End If
                Next
                If AddProjectNode Then
                    For i = 1 To m_CallbackCol3.Count
                        callback3 = m_CallbackCol3.Item(i)
                        If callback3 IsNot Nothing Then
                            AddProjectNode = callback3.AddProjectNodeValid(refid, parentid, catalognodeid)
                            If Not AddProjectNode Then Exit For
                        End If
                    Next
                End If
            End If
            If AddProjectNode Then
                ' Jetzt kann ernsthaft gearbeitet werden
                If clipboardid = "" Then ' Neuerstellung eines nodes durchführen

                    ' Each pending add is stored as one string "parentid,catalogueid,refid".
                    ' For example, parent "P1", catalogue "C7" and refid "R3" give "P1,C7,R3".
                    ' OnCreateNode and the failure loop below read the three parts back in
                    ' that order with successive NextString calls, so the layout here and
                    ' those readers must change together.
                    projectnodeid = parentid & "," & catalognodeid & "," & refid
                    ' The entry is stored before CreateNode, so an OnCreateNode arriving during or
                    ' after the call can find it.
                    m_AddRefIdCol.Add(projectnodeid)
                    ' projectparentnode may be an ancestor found by the climb. projecttreenode is
                    ' still Nothing on this path.
                    AddProjectNode = cataloguenode.DeviceObject.CreateNode(projectparentnode, projecttreenode, cataloguenode)
                    ' On failure the newest entry with the same parent and catalogue parts is
                    ' removed, and its refid is reported as a failed add with an empty node id.
                    ' With pending "P1,C7,R1" and "P1,C7,R3", the search from the end takes R3.
                    If Not AddProjectNode Then
                        i = m_AddRefIdCol.Count
                        Do While i >= 1
                            projectnodeid = m_AddRefIdCol.Item(i)
                            If parentid = clsStringUtil.NextString(projectnodeid) Then
                                If catalognodeid = clsStringUtil.NextString(projectnodeid) Then
                                    ' Removal by position is done right before Exit Do, so the
                                    ' shifted indices are never used.
                                    m_AddRefIdCol.Remove(i)
                                    DoOnAddProjectNodeCallback(clsStringUtil.NextString(projectnodeid), "", False)
                                    Exit Do
                                End If
                            End If

                            i -= 1
                        Loop
                    End If
                Else

                    ' Clipboardprojectnote nach meinem Entwurf in die Devicespezifische Projectnode umwandeln
                    copiedids = New clsCollection
                    ' The top clipboard node goes first and AddToClipCol appends the
                    ' descendants. Every node therefore comes after its parent, so the lookup
                    ' in copiedids below always finds the parent's new copy.
                    clipnodes = New clsCollection
                    clipnodes.Add(projecttreenode) ' den übergeordneten projectnodeeinsetzen
                    AddToClipCol(clipnodes, projecttreenode) ' die Subnodes nach einsetzen
                    For i = 1 To clipnodes.Count
                        projecttreenode = clipnodes.Item(i)
                        If i = 1 Then ' das oberste parent knotemn umkopieren
                            ' The top node is copied under the requested parent through the
                            ' device's clipboard blob interface.
                            projectnodeid = CType(projecttreenode.CatalogueObject.DeviceObject, IPACTwareDeviceInt).CreateNodeFromClipboardBlob(CType(projectparentnode, IPACTwareDescriptor), CType(projecttreenode, IPACTwarePersistentData).GetData)
                        Else ' die childs kopieren
                            ' copiedids maps a clipboard node id to the id of its new
                            ' project copy. The child is created under the copy of its
                            ' clipboard parent.
                            projectparentnode = PWBO.Project.GetProjectNode(copiedids.Item(CType(projecttreenode.Parents.Item(1), IPACTwareDescriptor).id))
                            ' Devices that offer the newer interface get an extra False argument.
                            ' The others use the same call as the top node.
                            If TypeOf projecttreenode.CatalogueObject.DeviceObject Is IPACTwareDeviceInt2 Then
                                projectnodeid = CType(projecttreenode.CatalogueObject.DeviceObject, IPACTwareDeviceInt2).CreateNodeFromClipboardBlob(CType(projectparentnode, IPACTwareDescriptor), CType(projecttreenode, IPACTwarePersistentData).GetData, False)
                            Else
                                projectnodeid = CType(projecttreenode.CatalogueObject.DeviceObject, IPACTwareDeviceInt).CreateNodeFromClipboardBlob(CType(projectparentnode, IPACTwareDescriptor), CType(projecttreenode, IPACTwarePersistentData).GetData)
                            End If
                        End If
                        ' An empty id means the copy was not created. The error is shown with
                        ' the catalogue name and copying stops. Copies made so far stay in
                        ' copiedids.
                        If projectnodeid <> "" Then
                            ' Stored as value new id, key clipboard node id, which is the key the
                            ' lookup above uses for children.
                            copiedids.Add(projectnodeid, CType(projecttreenode, IPACTwareDescriptor).id)
                        Else
                            ShowMessage(201, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, projecttreenode.CatalogueObject.Name)
                            Exit For
                        End If
                    Next

                    ' Prebuild all devices
                    For i = 1 To copiedids.Count
                        ' Each copy is loaded in copy order, parent before children. The first
                        ' failed load ends the loop and makes the result False. Ids that no longer
                        ' resolve to a node are skipped.
                        projectnode = PWBO.Project.GetProjectNode(copiedids.Item(i))
                        If projectnode IsNot Nothing Then
                            AddProjectNode = projectnode.ForceLoad
                            If Not AddProjectNode Then Exit For
                        End If
                    Next

                    ' Überfüssige Nodes recovern falls das load Fehlschlägt
                    If Not AddProjectNode Then
                        ' Rollback runs from the last copy to the first, so children go before
                        ' their parents. Each goes through RemoveProjectNode with the caller's
                        ' refid, which opens its own transaction.
                        For i = copiedids.Count To 1 Step -1
                            RemoveProjectNode(copiedids.Item(i), refid)
                        Next
                    End If

                End If
            Else
                ' Reached when validation or a sink refused. Message 201 names the catalogue node,
                ' or a placeholder when none was found. A failing CreateNode does not show it.
                Dim catalogname As String
                If cataloguenode Is Nothing Then
                    catalogname = "<UNKOWN>"
                Else
                    catalogname = cataloguenode.Name
                End If
                ShowMessage(201, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, catalogname)
            End If
            If AddProjectNode Then
                ' Only a successful request marks the project changed. m_ProjectChanged records
                ' that the structure changed since the last load or save.
                SetChangeFlag(True)
                m_ProjectChanged = True
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
        Cursor.Current = oldcursor
    End Function

    Public ReadOnly Property Collection() As IPACTwareProjectNodeCollection Implements IPACTwareProject.Collection
        Get
            Return m_ProjectCollection
        End Get
    End Property

    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements IPACTwareProject.ConnectNode
        ' The short overload always asks for verbose output.
        Return ConnectNode(id, childsflag, True)
    End Function

    Public Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements IPACTwareProject4.ConnectNode
        ConnectNode = False
        Try
            TraceIn()
            ' The helper does the work. An exception is shown and the result stays False.
            ConnectNode = clsProjectConnectHelper.Start(id, childsflag, verbose)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function DisconnectNode(ByVal id As String, ByVal verbose As Boolean) As Boolean Implements IPACTwareProject4.DisconnectNode
        DisconnectNode = False
        Try
            TraceIn()
            DisconnectNode = clsProjectDisconnectHelper.Start(id, verbose)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function DisconnectNode(ByVal id As String) As Boolean Implements IPACTwareProject.DisconnectNode
        ' The short overload always asks for verbose output.
        Return DisconnectNode(id, True)
    End Function


    Public ReadOnly Property Changed() As Boolean Implements IPACTwareProject.Changed
        Get
            Return m_Changed
        End Get
    End Property

    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements IPACTwareProject.DownloadNode
        ' The short overload always asks for verbose output.
        Return DownloadNode(id, childsflag, True)
    End Function

    Public Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements IPACTwareProject4.DownloadNode
        DownloadNode = False
        Try
            TraceIn()
            DownloadNode = clsProjectDownloadHelper.Start(id, childsflag, verbose)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode Implements IPACTwareProject.GetProjectNode
        GetProjectNode = Nothing
        Try
            TraceIn()
            ' Lookup exceptions are swallowed, so an unknown id gives Nothing. The node callbacks
            ' below rely on this to ignore unknown ids.
            Try
                GetProjectNode = m_ProjectCollection.Item(id)
            Catch ex As Exception

            End Try
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function GetProjectNodeByTag(ByVal Tagname As String) As IPACTwareProjectNode Implements IPACTwareProject.GetProjectNodeByTag
        GetProjectNodeByTag = Nothing
        Try
            TraceIn()
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function LockProject() As Boolean Implements IPACTwareProject.LockProject
        LockProject = False
        Try
            TraceIn()
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public ReadOnly Property Name() As String Implements IPACTwareProject.Name
        Get
            Return m_ProjectName
        End Get
    End Property

    Public Sub ReleaseProjectNode(ByVal id As String) Implements IPACTwareProject.ReleaseProjectNode
        Try
            TraceIn()
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one node permanently inside a sink transaction. The refid reaches the sinks through
    ''' m_DelRefIdCol and NodeDestroyed.
    ''' </summary>
    Public Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean Implements IPACTwareProject.RemoveProjectNode
        RemoveProjectNode = True
        Try
            TraceIn()
            Dim node As IPACTwareProjectNode
            Dim invokeid As String

            invokeid = DoTransactionStart()
            node = m_ProjectCollection.Item(id)
            ' A lookup that returns Nothing gives False with no message. A failing removal shows
            ' message 203.
            RemoveProjectNode = node IsNot Nothing
            If RemoveProjectNode Then
                RemoveProjectNode = RemoveNode(node, refid, True)
                If Not RemoveProjectNode Then
                    ShowMessage(203, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                End If
            End If
            ' Success sets the change flag and marks a structural change, as in AddProjectNode.
            If RemoveProjectNode Then
                SetChangeFlag(True)
                m_ProjectChanged = True
            End If
            DoTransactionEnd(invokeid, True)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function UnLockProject() As Boolean Implements IPACTwareProject.UnLockProject
        UnLockProject = True
        Try
            TraceIn()
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean Implements IPACTwareProject.UploadNode
        ' The short overload always asks for verbose output.
        Return UploadNode(id, childsflag, True)
    End Function

    Public Function UploadNode(ByVal id As String, ByVal childsflag As Boolean, ByVal verbose As Boolean) As Boolean Implements IPACTwareProject4.UploadNode
        UploadNode = False
        Try
            TraceIn()
            UploadNode = clsProjectUploadHelper.Start(id, childsflag, verbose)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' Moves a node under a new parent. A node whose online state is connected (offline or online)
    ''' is refused. The new parent must pass IsValidParent, and the device performs the move inside
    ''' a sink transaction.
    ''' </summary>
    Public Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean Implements IPACTwareProject.MoveProjectNode
        MoveProjectNode = False
        Try
            TraceIn()
            Dim cat As IPACTwareCatalogueNode = Nothing
            Dim invokeid As String
            Dim node As IPACTwareProjectNode
            Dim parentnode As IPACTwareProjectNode = Nothing


            node = m_ProjectCollection.Item(id)
            If node IsNot Nothing Then MoveProjectNode = True
            ' Or evaluates both comparisons. Either connected state refuses the move.
            If node.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Or node.OnlineState = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE Then MoveProjectNode = False
            ' if in Process return false.
            If MoveProjectNode Then   ' check parent allowed
                parentnode = m_ProjectCollection.Item(newparentid)
                cat = node.CatalogueObject
                MoveProjectNode = IsValidParent(cat, parentnode)
            End If

            If MoveProjectNode Then
                invokeid = DoTransactionStart()
                ' The device does the move. Sink notices for it come through OnMoveNode, which
                ' also marks the structural change.
                MoveProjectNode = cat.DeviceObject.MoveNode(node, parentnode)
                DoTransactionEnd(invokeid, MoveProjectNode)
            End If
            TraceOut()
        Catch e As Exception
            ' An exception always ends in False, as well as being shown.
            MoveProjectNode = False
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' Saves one node through the database and tells the sinks in m_CallbackCol the result. The
    ''' change flag is cleared only when the save succeeded, no structural change is pending and no
    ''' node is still persistent-modified.
    ''' </summary>
    Public Function SaveProjectNode(ByVal id As String) As Boolean Implements IPACTwareProject.SaveProjectNode
        SaveProjectNode = False
        Try
            TraceIn()
            Dim projnod As IPACTwareProjectNode
            Dim i As Integer
            Dim callback As IPACTwareProjectEvents
            Dim changed As Boolean 'Default...ist ungesichert...wer das ändert blöd.
            projnod = m_ProjectCollection.Item(id)
            If projnod IsNot Nothing Then SaveProjectNode = CType(PWDB, IPACTwareDatabaseInt).SaveSingleProjectNode(projnod)
            For i = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(i)
                If callback IsNot Nothing Then callback.OnSaveProjectNode(id, SaveProjectNode)
            Next
            'Falls projekt gelöscht wurde das nächste neu gesetzt. wenn geändert aber alle gesichert hier kein flag korrektur
            If SaveProjectNode And Not m_ProjectChanged Then
                For i = 1 To m_ProjectCollection.Count
                    projnod = m_ProjectCollection.Item(i)
                    changed = False
                    ' Example: nodes A and B are both modified and only A is saved. B still
                    ' reports the persistent-modified state, so the flag stays True.
                    If projnod.ChangeState = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then
                        changed = True
                        Exit For
                    End If
                Next
                If Not changed Then SetChangeFlag(False)
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function SortProjectNodes(ByVal id As String, ByVal ascending As Boolean) As Boolean Implements IPACTwareProject.SortProjectNodes
        Return False
    End Function

    Public ReadOnly Property SortedCollection() As IPACTwareProjectNodeCollection Implements IPACTwareProject.SortedCollection
        Get
            Return m_ProjectCollection
        End Get
    End Property

    ''' <summary>
    ''' Tauscht einen Project Knoten in einen Catalog Projectnode.
    ''' </summary>
    ''' <param name="projectnodeid">DI des zu tauschenden projects</param>
    ''' <param name="catalogueid">Id der Dredietitionsknotens an dessen Stelle der projectnoode tritt</param>
    ''' <param name="refid">ID mit welcher der Exschange vorgemerkt wurde</param>
    Public Function ExchangeProjectNode(ByVal projectnodeid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean Implements IPACTwareProject4.ExchangeProjectNode
        ExchangeProjectNode = False
        Try
            TraceIn()
            Dim catalognode As IPACTwareCatalogueNode
            Dim exchangenode As IPACTwareProjectNode
            Dim parentexchangenode As IPACTwareProjectNode
            catalognode = Nothing
            exchangenode = Nothing
            parentexchangenode = Nothing

            ' checks ob Tauschen an alter stelle überhaupt ok ist
            ExchangeProjectNode = True
            Try
                exchangenode = m_ProjectCollection.Item(projectnodeid)
                If exchangenode Is Nothing Then ExchangeProjectNode = False
            Catch ex As Exception
                ExchangeProjectNode = False
            End Try
            ' Only nodes whose catalogue object supports the EXCHANGENODE use case can be
            ' exchanged.
            If ExchangeProjectNode Then ExchangeProjectNode = exchangenode.CatalogueObject.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_EXCHANGENODE)
            If ExchangeProjectNode Then ' Benötigten Catnode holen
                Try
                    catalognode = PWBO.Catalogue.Item(catalogueid)
                    If catalognode Is Nothing Then ExchangeProjectNode = False
                Catch ex As Exception
                    ExchangeProjectNode = False
                End Try
            End If
            ' The new catalogue node must be a valid child of the node's parent, or fit the top
            ' level when the node has none.
            If ExchangeProjectNode Then ' Checken ob Tausch an neuer Stelle ok
                ' Only the first parent is used. A node without parents is tested for the top
                ' level.
                If exchangenode.Parents.Count > 0 Then parentexchangenode = exchangenode.Parents.Item(1)
                ExchangeProjectNode = IsValidParent(catalognode, parentexchangenode)
            End If
            If ExchangeProjectNode Then
                Dim e As clsExchangeProjectNodeAllowedEventArgs
                e = New clsExchangeProjectNodeAllowedEventArgs(Me, catalognode, exchangenode, refid)
                Using e
                    RaiseEvent ExchangeProjectNodeAllowed(Me, e)
                    ' The handlers' answer decides. The argument is disposed once the event
                    ' returns.
                    ExchangeProjectNode = e.Allowed
                End Using
            End If
            If ExchangeProjectNode Then ' Umtauschen selbst aufrufen
                ' The device of the new catalogue node carries out the exchange and returns its
                ' result.
                ExchangeProjectNode = catalognode.DeviceObject.ExchangeProjectNode(exchangenode, catalognode, refid)
            End If

            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' Löst ein Changed event aus für ein Projekt. wird vom Templateknoten benötigt wenn
    ''' dieser fremd auf einen Cat/Projectnode zugreift.
    ''' </summary>
    Public Function TriggerProjectChange() As Boolean Implements IPACTwareProject3.TriggerProjectChange
        TriggerProjectChange = False
        Try
            TraceIn()
            ' Only the change flag is set, not m_ProjectChanged, so a later SaveProjectNode may
            ' clear it again once no node is modified.
            SetChangeFlag(True)
            TriggerProjectChange = True
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function AddEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean Implements IPACTwareProject3.AddEventSink3
        AddEventSink3 = False
        Try
            TraceIn()
            ' After Dispose has cleared m_CallbackCol3, this returns False and registers nothing.
            If m_CallbackCol3 IsNot Nothing Then
                Dim sinkdesc As IPACTwareDescriptor
                sinkdesc = CType(sink, IPACTwareDescriptor)
                ' Keyed by descriptor id, like AddEventSink. A duplicate id is refused and logged.
                AddEventSink3 = m_CallbackCol3.Add(sink, sinkdesc.id)
                If Not AddEventSink3 Then
                    ShowData(PROT_ERROR, "Eventsink already defined! (" & sinkdesc.id & ")")
                End If
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    Public Function RemoveEventSink3(ByVal sink As IPACTwareProjectEvents3) As Boolean Implements IPACTwareProject3.RemoveEventSink3
        RemoveEventSink3 = False
        Try
            TraceIn()
            If m_CallbackCol3 IsNot Nothing Then
                Dim sinkdesc As IPACTwareDescriptor
                sinkdesc = CType(sink, IPACTwareDescriptor)
                ' Returns what Remove reports. After Dispose it returns False.
                RemoveEventSink3 = m_CallbackCol3.Remove(sinkdesc.id)
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Function

    ''' <summary>
    ''' Device report of a move. Parent ids are empty strings for the top level. Sinks in
    ''' m_CallbackCol hear only of successes, and m_CallbackCol3 sinks always get the flag.
    ''' </summary>
    Public Sub OnMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, ByVal oldparentnode As IPACTwareProjectNode, ByVal success As Boolean) Implements IPACTwareDeviceEvents2.OnMoveNode
        Try
            TraceIn()
            Dim i As Integer
            Dim callback As IPACTwareProjectEvents
            Dim callback3 As IPACTwareProjectEvents3
            Dim newid As String
            Dim oldid As String
            If node IsNot Nothing Then
                If newparentnode IsNot Nothing Then newid = CType(newparentnode, IPACTwareDescriptor).id Else newid = ""
                If oldparentnode IsNot Nothing Then oldid = CType(oldparentnode, IPACTwareDescriptor).id Else oldid = ""
                If success Then
                    For i = 1 To m_CallbackCol.Count
                        callback = m_CallbackCol.Item(i)
                        If callback IsNot Nothing Then callback.OnMoveProjectNode(CType(node, IPACTwareDescriptor).id, newid, oldid)
                    Next
                End If
                For i = 1 To m_CallbackCol3.Count
                    callback3 = m_CallbackCol3.Item(i)
                    If callback3 IsNot Nothing Then callback3.OnMoveProjectNode(CType(node, IPACTwareDescriptor).id, newid, oldid, success)
                Next
                ' Only a successful move counts as a structural change. The change flag itself is
                ' left to the node's change state.
                If success Then m_ProjectChanged = True
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    ''' <summary>
    ''' Device report of a created node. It adds the node to the collection, finds the pending add
    ''' that led to it, sends the add result with that refid, and on success subscribes to the
    ''' node's events.
    ''' </summary>
    Public Sub OnCreateNode(ByVal parent As IPACTwareProjectNode, ByVal node As IPACTwareProjectNode, ByVal success As Boolean) Implements IPACTwareDeviceEvents2.OnCreateNode
        Try
            TraceIn()

            Dim nodecatalogueid As String
            Dim found As Boolean
            Dim i As Integer
            Dim refid As String
            Dim projectid As String
            Dim entryparentid As String
            Dim catalogitem As String
            Dim item As String
            Dim parentitem As String
            Dim parentnode As IPACTwareProjectNode
            ' The node joins the collection before any notification, so a sink that looks up the
            ' new id through GetProjectNode finds it.
            If success Then m_ProjectCollectionInt.Add(node)
            parentitem = ""
            If parent IsNot Nothing Then parentitem = CType(parent, IPACTwareDescriptor).id
            ' A missing node turns a reported success into a failure, with empty ids.
            If node IsNot Nothing And success Then
                nodecatalogueid = CType(node.CatalogueObject, IPACTwareDescriptor).id
                projectid = CType(node, IPACTwareDescriptor).id
            Else
                nodecatalogueid = ""
                projectid = ""
                success = False
            End If
            refid = ""
            ' This finds the pending add that produced the created node. An entry matches when
            ' its first part equals the reported parent's id, or, when that fails, when the
            ' reported parent is where AddProjectNode climbs from the entry's parent: its first
            ' visible ancestor, or the top level. Its catalogue part must also equal the node's
            ' catalogue id. A failed or missing node has an empty nodecatalogueid and accepts any
            ' catalogue part. A matched entry is removed, so each pending add is consumed
            ' once.
            For i = 1 To m_AddRefIdCol.Count
                item = m_AddRefIdCol.Item(i)
                entryparentid = clsStringUtil.NextString(item)
                found = (parentitem = entryparentid)
                If Not (entryparentid = "") And Not found Then
                    ' Example: entry "P1,C7,R3" where AddProjectNode climbed from P1 past
                    ' invisible H to visible V, and the device reports parent V. The direct test
                    ' fails, then the climb from P1 skips H and stops at V, which matches.
                    parentnode = CType(Me, IPACTwareProject).GetProjectNode(entryparentid)
                    If parentnode IsNot Nothing Then
                        Do
                            If parentnode.Parents IsNot Nothing AndAlso parentnode.Parents.Count > 0 Then
                                parentnode = parentnode.Parents.Item(1)
                            Else
                                parentnode = Nothing
                            End If
                        Loop Until parentnode Is Nothing OrElse parentnode.Visible
                        If parentnode Is Nothing Then
                            found = (parentitem = "")
                        Else
                            found = (parentitem = CType(parentnode, IPACTwareDescriptor).id)
                        End If
                    End If
                End If
                If found Then
                    catalogitem = clsStringUtil.NextString(item)
                    If nodecatalogueid = "" Or nodecatalogueid = catalogitem Then
                        refid = clsStringUtil.NextString(item)
                        ' Removing inside the loop is safe because Exit For follows at once.
                        m_AddRefIdCol.Remove(i)
                        Exit For
                    End If
                End If
            Next
            ' Herumkasteln bis der refid da ist um den eintrag zu aktuallisieren.
            DoOnAddProjectNodeCallback(refid, projectid, success)
            ' Nodes created without a matching entry get an empty refid. During a project load the
            ' notification is queued instead of sent.
            If success Then
                ' These two registrations route the node's change state and connect, download and
                ' upload reports to this project. NodeDestroyed removes both.
                node.AddEventSink(CType(Me, IPACTwareProjectNodeEvents))
                CType(node, IPACTwareProjectNodeInt).AddEventSink(Me)
                m_ProjectChanged = True
                ' A created node that is already persistent-modified also raises the change flag.
                If node.ChangeState = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then SetChangeFlag(True)
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnDeleteNode(ByVal node As IPACTwareProjectNode, ByVal success As Boolean) Implements IPACTwareDeviceEvents2.OnDeleteNode
        Try
            TraceIn()
            ' Only successful deletes are acted on. The node is not disposed here.
            If success Then NodeDestroyed(node, False)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnGetCatalogueNodes(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal success As Boolean) Implements IPACTwareDeviceEvents2.OnGetCatalogueNodes
        'Nothing to do
    End Sub

    Public Sub OnMoveNode(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, ByVal oldparentnode As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnMoveNode
        Try
            TraceIn()
            ' The older device interface has no success flag, so its report counts as a success.
            OnMoveNode(node, newparentnode, oldparentnode, True)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnCreateNode(ByVal node As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnCreateNode
        Try
            TraceIn()
            Dim parent As IPACTwareProjectNode

            If node IsNot Nothing Then
                ' The older interface gives no parent, so the node's first parent is used, or
                ' Nothing at the top level.
                If node.Parents.Count > 0 Then
                    parent = node.Parents.Item(1)
                Else
                    parent = Nothing
                End If
                OnCreateNode(parent, node, True)
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnDeleteNode(ByVal node As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnDeleteNode
        Try
            TraceIn()
            ' Treated as a successful delete.
            OnDeleteNode(node, True)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnGetCatalogueNodes(ByVal nodes As IPACTwareCatalogueNodeCollection) Implements IPACTwareDeviceEvents.OnGetCatalogueNodes
        'Nothing to do
    End Sub

    Public Sub OnVisible(ByVal descriptor As IPACTwareDescriptor, ByVal visible As Boolean) Implements IPACTwareProjectNodeEvents.OnVisible
        ' Nothing to do
    End Sub

    Public Sub OnCaption(ByVal descriptor As IPACTwareDescriptor, ByVal caption As String) Implements IPACTwareProjectNodeEvents.OnCaption
        'Nothing to do
    End Sub

    Public Sub OnChangeState(ByVal descriptor As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeChangeState) Implements IPACTwareProjectNodeEvents.OnChangeState
        Try
            TraceIn()
            ' Only raises the flag. Clearing happens through SetChangeFlag calls from saving and
            ' loading.
            If state = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Then SetChangeFlag(True)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnIcon(ByVal descriptor As IPACTwareDescriptor, ByVal icon As System.Drawing.Icon) Implements IPACTwareProjectNodeEvents.OnIcon
        'Nothing to do
    End Sub

    Public Sub OnOnlineState(ByVal descriptior As IPACTwareDescriptor, ByVal state As PACTwareEnumNodeOnlineState) Implements IPACTwareProjectNodeEvents.OnOnlineState
        'Nothing to do
    End Sub

    ''' <summary>
    ''' After the database loads a project, the name is taken over, the change flag is recomputed
    ''' from the nodes and the structural-change mark is reset.
    ''' </summary>
    Public Sub OnLoadData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnLoadData
        Try
            TraceIn()
            Dim col As clsCollection
            Dim found As Boolean
            Dim i As Integer
            Dim node As IPACTwareProjectNode
            ProjectName = name
            found = False
            col = m_ProjectCollectionInt.GetClonedCol

            For i = 1 To col.Count
                node = col.Item(i)
                ' The flag ends True as soon as one node reports the persistent-modified state,
                ' and False when none does or the collection is empty.
                found = node.ChangeState = PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
                If found Then Exit For
            Next
            SetChangeFlag(found)
            m_ProjectChanged = False
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Sub OnLockData(ByVal ThisObject As IPACTwareDescriptor) Implements IPACTwareDatabaseEvents.OnLockData
    End Sub

    ''' <summary>
    ''' After a database save, the name is taken over and both change marks are reset.
    ''' </summary>
    Public Sub OnSaveData(ByVal name As String) Implements IPACTwareDatabaseEvents.OnSaveData
        Try
            TraceIn()
            Dim filename As String
            filename = IO.Path.GetFileName(name)
            ' A file name starting with "~$", such as "~$abc", leaves the name and both flags
            ' unchanged.
            If Not filename.StartsWith("~$") Then
                ProjectName = name
                SetChangeFlag(False)
                m_ProjectChanged = False
            End If
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    Public Function OnUnLockData(ByVal ThisObject As IPACTwareDescriptor) As Boolean Implements IPACTwareDatabaseEvents.OnUnLockData

    End Function

    Public Sub OnConnect(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnConnect
        ' The older node event interfaces carry no flag, so these overloads report success.
        OnConnect(nodeid, True)
    End Sub

    Public Sub OnDisConnect(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnDisConnect
        OnDisConnect(nodeid, True)
    End Sub

    Public Sub OnDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnDownload
        OnDownload(nodeid, True)
    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String) Implements IPACTwareProjectNodeIntEvents.OnTerminateApplication
    End Sub

    Public Sub OnUpload(ByVal nodeid As String) Implements IPACTwareProjectNodeIntEvents.OnUpload
        OnUpload(nodeid, True)
    End Sub

    ''' <summary>
    ''' Node ids that GetProjectNode cannot find are ignored. usercancel is passed as False, so a
    ''' failure raises ID_FAILED and never ID_USERABORT.
    ''' </summary>
    Public Sub OnConnect(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnConnect
        Try
            TraceIn()
            Dim node As IPACTwareDescriptor
            node = CType(GetProjectNode(nodeid), IPACTwareDescriptor)
            If node IsNot Nothing Then DoOnConnectNode(node, success, False)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    ''' <summary>
    ''' As OnConnect: unknown ids are ignored, and a failure is reported as ID_FAILED.
    ''' </summary>
    Public Sub OnDisConnect(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnDisConnect
        Try
            TraceIn()
            Dim node As IPACTwareDescriptor
            node = CType(GetProjectNode(nodeid), IPACTwareDescriptor)
            If node IsNot Nothing Then DoOnDisconnectNode(node, success, False)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub

    ''' <summary>
    ''' As OnConnect, for download results.
    ''' </summary>
    Public Sub OnDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnDownload
        Try
            TraceIn()
            Dim node As IPACTwareDescriptor
            node = CType(GetProjectNode(nodeid), IPACTwareDescriptor)
            If node IsNot Nothing Then DoOnDownloadNode(node, success, False)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try

    End Sub

    Public Sub OnEndProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnEndProjectDownload
    End Sub

    Public Sub OnStartProjectDownload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnStartProjectDownload
    End Sub

    Public Sub OnTerminateApplication(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnTerminateApplication
    End Sub

    ''' <summary>
    ''' As OnConnect, for upload results.
    ''' </summary>
    Public Sub OnUpload(ByVal nodeid As String, ByVal success As Boolean) Implements IPACTwareProjectNodeIntEvents2.OnUpload
        Try
            TraceIn()
            Dim node As IPACTwareDescriptor
            node = CType(GetProjectNode(nodeid), IPACTwareDescriptor)
            If node IsNot Nothing Then DoOnUploadNode(node, success, False)
            TraceOut()
        Catch e As Exception
            ShowExeption(e)
        End Try
    End Sub


    ''' <summary>
    ''' All collections exist before any subscription, so a callback that arrives during
    ''' construction finds them.
    ''' </summary>
    Public Sub New()
        m_ProjectLoadDeferredCallbackCol = Nothing
        m_CallbackCol = New clsCollection
        m_CallbackCol3 = New clsCollection
        m_AddRefIdCol = New clsCollection
        m_DelRefIdCol = New clsCollection
        m_ProjectCollectionInt = New clsProjectNodeCollection
        ' Both fields hold one object, which keeps the public and the internal view in step.
        m_ProjectCollection = m_ProjectCollectionInt
        m_Changed = False
        Dim device As IPACTwareDevice

        ' Subscribes to every device present in PWBOInt.DeviceObjects at this point. Devices that
        ' support the second event interface get the sink with success flags, the others the older
        ' one.
        For i = 1 To PWBOInt.DeviceObjects.Count
            device = PWBOInt.DeviceObjects.Item(i)
            If TypeOf device Is IPACTwareDevice2 Then
                CType(device, IPACTwareDevice2).AddEventSink(CType(Me, IPACTwareDeviceEvents2))
            Else
                device.AddEventSink(CType(Me, IPACTwareDeviceEvents))
            End If
            AddHandler device.OnExchangeProjectNode, AddressOf DeviceObject_OnExchangeProjectNode
        Next
        ' Database load and save events feed OnLoadData and OnSaveData.
        PWDB.AddEventSink(CType(Me, IPACTwareDatabaseEvents))
    End Sub

    ''' <summary>
    ''' Undoes the constructor's subscriptions in the same split by device interface.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim device As IPACTwareDevice
        Dim i As Integer
        Dim ret As Boolean = False
        If disposing Then
            Try
                If PWBOInt IsNot Nothing Then
                    For i = 1 To PWBOInt.DeviceObjects.Count
                        device = PWBOInt.DeviceObjects.Item(i)
                        If TypeOf device Is IPACTwareDevice2 Then
                            CType(device, IPACTwareDevice2).RemoveEventSink(CType(Me, IPACTwareDeviceEvents2))
                        Else
                            device.RemoveEventSink(CType(Me, IPACTwareDeviceEvents))
                        End If
                        RemoveHandler device.OnExchangeProjectNode, AddressOf DeviceObject_OnExchangeProjectNode
                    Next
                End If

                If PWDB IsNot Nothing Then PWDB.RemoveEventSink(CType(Me, IPACTwareDatabaseEvents))
                ret = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try

        Else
            ret = True
        End If
        ' The fields are cleared only when unsubscribing succeeded, or when disposing is False.
        ' The methods that check these fields for Nothing then become no-ops.
        If ret Then
            m_CallbackCol = Nothing
            m_CallbackCol3 = Nothing
            m_ProjectCollection = Nothing
            m_DelRefIdCol = Nothing
            m_AddRefIdCol = Nothing
        End If
        Dispose = ret
    End Function

    Private Sub DeviceObject_OnExchangeProjectNode(ByVal sender As Object, ByVal e As PWID.IOnExchangeProjectNodeEventArgs)
        ' Relays a device's exchange event, with this project as sender and the device's argument
        ' passed through unchanged.
        RaiseEvent OnExchangeProjectNode(Me, e)
    End Sub

End Class
