' Adds a project node built from a catalogue node beneath an optional parent and returns the new
' node's id, while a two-stage progress action runs. CreateChild stores the parent and catalogue
' node, then starts a clsProgressAction whose callback calls AddProjectNode tagged with a fresh
' GUID. The constructor registers the object as a project event sink, so OnAddProjectNode later
' receives the completion, matches the GUID, records the id and closes the progress window.
' CreateChild returns that recorded id, or an empty string when Start fails.
Option Strict Off
Option Explicit On

Friend Class clsCreateChildHelper
    Inherits PWUtil4.clsPWBase
    Implements PWID.IPACTwareProjectEvents3



    '******************************************************************************************
    'class name:    clsCreateChildHelper
    '
    'descrpiption:  Hilfsklasse zum Erzeugen einer Projektknotens
    '
    'Language:      english
    '******************************************************************************************

    Private m_Disposed As Boolean
    ''' <summary>
    ''' Stays Nothing until OnAddProjectNode sees the matching completion, and is set to an empty
    ''' string when stage 2 is refused.
    ''' </summary>
    Private m_NodeId As String                                'Enthält die NodeId des erzeugten Knotens nach dem Add
    Private m_Progress As clsProgressAction                   'Enthält eine Instanz der Klasse Progress
    Private m_Active As Boolean
    Private m_CatNode As PWID.IPACTwareCatalogueNode
    Private m_ParentNode As PWID.IPACTwareProjectNode
    ''' <summary>
    ''' A fresh GUID for each add request, used only to tell this helper's own OnAddProjectNode
    ''' event apart from adds raised elsewhere.
    ''' </summary>
    Private m_InvokeId As String

    ''' <summary>
    ''' Lets the CreationState source decide whether to go on. The answer is False when there is no
    ''' progress action, and otherwise whatever stage 1 of the progress returns, so a refusal there
    ''' reaches node creation.
    ''' </summary>
    Friend Sub CreationStateHandler(ByRef [continue] As Boolean)
        [continue] = False

        If Not (m_Progress Is Nothing) Then
            [continue] = m_Progress.SetState(1)
        End If

    End Sub

    Friend ReadOnly Property Progress() As clsProgressAction
        Get
            Progress = m_Progress
        End Get
    End Property

    Friend Property Active() As Boolean
        Get
            Active = m_Active
        End Get
        Set(ByVal Value As Boolean)
            m_Active = Value
        End Set
    End Property

    Private Function CreateChildCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean

        Dim success As Boolean = False
        ' dataobject is the helper that CreateChild passed as Me, so Active and Progress below
        ' belong to this same instance.
        Dim childhelper As clsCreateChildHelper = DirectCast(dataobject, clsCreateChildHelper)

        ' A stop request is acknowledged by returning True without adding anything.
        If state = clsProgressAction.CALLBACK_TYPE.STOPVALID Then
            success = True
            Return success
        End If

        childhelper.Active = True 'Ok knotenupload angesteuert
        ' Two stages: 1 while the add is pending, and 2 when OnAddProjectNode reports completion.
        childhelper.Progress.Max = 2 'Fortschrittanzeige initialisieren (Max 2)
        success = childhelper.Progress.SetState(1) 'Fortschrittsanzeige Stufe 1  Knotenupload angesteuerst

        If success = True Then
            m_InvokeId = PWUtil4.clsGuid.GetGuid

            ' The handler is attached only for the duration of AddProjectNode, so creation-state
            ' events reach this progress action only while its own add runs.
            AddHandler PWDOInt.CreationState, AddressOf CreationStateHandler

            ' With no parent, an empty string is passed as the parent id. The invoke GUID comes
            ' back as refid in OnAddProjectNode.
            success = PWBO.Project.AddProjectNode(If(m_ParentNode Is Nothing, "", DirectCast(m_ParentNode, PWID.IPACTwareDescriptor).id), "", DirectCast(m_CatNode, PWID.IPACTwareDescriptor).id, m_InvokeId)

            RemoveHandler PWDOInt.CreationState, AddressOf CreationStateHandler

        End If
        Return success
    End Function

    'Alle Funktionen ohne Bedeutung für Katalogupdate
    Public Sub OnMoveProjectNode(ByVal id As String, ByVal newparentid As String, ByVal oldparentid As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnMoveProjectNode
    End Sub

    Public Sub OnSaveProjectNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnSaveProjectNode
    End Sub

    Public Sub OnProjectNameChanged(ByVal name As String) Implements PWID.IPACTwareProjectEvents3.OnProjectNameChanged
    End Sub

    ''' <summary>
    ''' Returns True for every request, so this sink never vetoes an add. DisconnectNodeValid and
    ''' RemoveProjectNodeValid behave the same way.
    ''' </summary>
    Public Function AddProjectNodeValid(ByVal refid As String, ByVal parentid As String, ByVal catalogueid As String) As Boolean Implements PWID.IPACTwareProjectEvents3.AddProjectNodeValid
        'Der Eintrag aus dem Katalog setzt den Knoten ab
        Return True
    End Function

    Public Function DisconnectNodeValid(ByVal id As String) As Boolean Implements PWID.IPACTwareProjectEvents3.DisconnectNodeValid
        'Der Eintrag aus dem Katalog setzt den Knoten ab
        Return True
    End Function

    Public Sub OnAddProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnAddProjectNode
        Try
            TraceIn()

            'Das event wurde von meinem eigenen AddProject-Aufruf ausgelöst?
            If refid = m_InvokeId Then
                'Ja, Abschluss Meldung
                If Not m_Progress.SetState(2) Then
                    'User hat ein Stopkommando eingegeben
                    id = ""
                End If

                ' Kept for CreateChild, which reads it after m_Progress.Start returns.
                m_NodeId = id ' Um die Id für die Rückgabe festzuhalten
                m_Progress.PWWindow.Unload()


            End If
            TraceOut()

        Catch e As Exception
            ' Exceptions are reported through ShowExeption and not rethrown to the project that
            ' raised the event.
            ShowExeption(e, "")
        End Try


    End Sub

    Public Sub OnChanged(ByVal changed As Boolean) Implements PWID.IPACTwareProjectEvents3.OnChanged
    End Sub

    Public Sub OnConnectNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnConnectNode

    End Sub

    Public Sub OnDisconnectNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnDisconnectNode

    End Sub

    Public Sub OnDownloadNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnDownloadNode
    End Sub

    Public Sub OnRemoveProjectNode(ByVal refid As String, ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnRemoveProjectNode
    End Sub

    Public Sub OnUploadNode(ByVal id As String, ByVal success As Boolean) Implements PWID.IPACTwareProjectEvents3.OnUploadNode
    End Sub


    Public Function RemoveProjectNodeValid(ByVal refid As String, ByVal id As String) As Boolean Implements PWID.IPACTwareProjectEvents3.RemoveProjectNodeValid
        Return True
    End Function

    Public Function CreateChild(ByVal parent As PWID.IPACTwareProjectNode, ByVal catnode As PWID.IPACTwareCatalogueNode) As String

        Dim nodeid As String = ""
        m_ParentNode = parent
        m_CatNode = catnode
        ' The helper passes itself as the data object that is handed back to CreateChildCallback.
        m_Progress = New clsProgressAction(AddressOf CreateChildCallback, Me, modFDT12Utils.CreateChildStr)

        If m_Progress.Start Then
            nodeid = m_NodeId
        End If

        Return nodeid
    End Function

    Public Sub New()
        MyBase.New()

        ' Because the sink is registered in the constructor, every project event reaches this
        ' instance until Dispose removes the sink.
        DirectCast(PWBO.Project, PWID.IPACTwareProject3).AddEventSink3(Me)
    End Sub

    ''' <summary>
    ''' IDisposable override
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dispose = False

        ' Only a managed dispose unhooks the sink. If removal throws, the result is False and the
        ' references below are kept.
        If disposing Then
            Try
                DirectCast(PWBO.Project, PWID.IPACTwareProject3).RemoveEventSink3(Me)
                Dispose = True
            Catch e As Exception
                ShowExeption(e, "")
            End Try
        Else
            Dispose = True
        End If

        If Dispose Then
            'dispose aggregated objects here
            m_Progress = Nothing
            m_ParentNode = Nothing
            m_CatNode = Nothing
        End If

        Return Dispose

    End Function


End Class
