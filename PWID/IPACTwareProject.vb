''' <summary>
''' Declares the project contract: a tree of project nodes looked up by id or tag, changed by add,
''' remove, move, exchange, sort and save calls, and driven by connect, disconnect, download and
''' upload. Listeners either register an IPACTwareProjectEvents sink or subscribe to the events
''' declared here. Most of those events use ProjectNodeActionEventHandler, whose args carry a source
''' descriptor and a PACTwareEnumSuccess result.
''' </summary>
Public Interface IPACTwareProject
    ReadOnly Property Name() As String
    ReadOnly Property Collection() As IPACTwareProjectNodeCollection
    Function AddEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareProjectEvents) As Boolean

    Function LockProject() As Boolean
    Function UnLockProject() As Boolean
    ReadOnly Property Changed() As Boolean
    Function GetProjectNode(ByVal id As String) As IPACTwareProjectNode
    Function GetProjectNodeByTag(ByVal Tagname As String) As IPACTwareProjectNode
    ''' <summary>
    ''' ReleaseProjectNode takes only an id, the same key GetProjectNode uses, not a tag name.
    ''' </summary>
    Sub ReleaseProjectNode(ByVal id As String)
    ''' <summary>
    ''' The parameters refid, parentid and catalogueid reappear in
    ''' IPACTwareProjectEvents.AddProjectNodeValid, and refid appears with the node id in
    ''' OnAddProjectNode.
    ''' </summary>
    Function AddProjectNode(ByVal parentid As String, ByVal clipboardid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean
    Function RemoveProjectNode(ByVal id As String, ByVal refid As String) As Boolean


    '-------------------------
    'Topologie
    Function MoveProjectNode(ByVal id As String, ByVal newparentid As String) As Boolean
    Function SaveProjectNode(ByVal id As String) As Boolean

    '-------------------------
    'Connect / Disconnect etc
    Event OnConnectNode As ProjectNodeActionEventHandler
    Event OnDisconnectNode As ProjectNodeActionEventHandler
    Event OnDownloadNode As ProjectNodeActionEventHandler
    Event OnUploadNode As ProjectNodeActionEventHandler
    Event OnSortProjectNodes As ProjectNodeActionEventHandler
    ''' <summary>
    ''' Connect, download and upload take childsflag, but DisconnectNode does not; IPACTwareProject4
    ''' adds a verbose flag to all four.
    ''' </summary>
    Function ConnectNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean
    Function DisconnectNode(ByVal id As String) As Boolean
    Function DownloadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean
    Function UploadNode(ByVal id As String, ByVal childsflag As Boolean) As Boolean

    '-------------------------
    ' Sorting
    ReadOnly Property SortedCollection() As IPACTwareProjectNodeCollection
    Function SortProjectNodes(ByVal id As String, ByVal ascending As Boolean) As Boolean

    '--------------------------------------------------
    ' Exchange Project Node
    Function ExchangeProjectNode(ByVal projectnodeid As String, ByVal catalogueid As String, ByVal refid As String) As Boolean
    ''' <summary>
    ''' The two exchange events use their own handler types, not ProjectNodeActionEventHandler like
    ''' the other events here.
    ''' </summary>
    Event ExchangeProjectNodeAllowed As ExchangeProjectNodeAllowedEventHandler
    Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler

End Interface
