''' <summary>
''' Describes one node of the project tree: read-only identity, display and state values, parent and
''' child collections, its catalogue entry, and string persistent data read and written per
''' IPACTwareDescriptor. Listeners attach through AddEventSink or through the change events for
''' device name, sort key and private dialogs. SortKey, PrivateDialogsEnabled and Visible are the
''' only writable properties.
''' </summary>
Public Interface IPACTwareProjectNode

    ReadOnly Property Tagname() As String
    <Obsolete("This method is deprecated, use IPACTwareProjectNode.GetObjectPointer and IPACTwareProjectNode.ReleaseObjectPointer instead.")> _
    ReadOnly Property ObjectPointer() As Object
    ReadOnly Property Icon() As System.Drawing.Icon
    ReadOnly Property Typ() As PWID.PACTwareEnumProjectNodeTyp
    ReadOnly Property Caption() As String
    ReadOnly Property Comment() As String
    ReadOnly Property CreationDate() As Date
    ReadOnly Property ChangeDate() As Date
    ReadOnly Property ChangeState() As PWID.PACTwareEnumNodeChangeState
    ReadOnly Property Loaded() As Boolean
    ReadOnly Property CatalogueObject() As IPACTwareCatalogueNode
    ReadOnly Property OnlineState() As PWID.PACTwareEnumNodeOnlineState
    Function GetPersistentData(ByVal Descriptor As IPACTwareDescriptor) As String
    Function SetPersistentData(ByVal Descriptor As IPACTwareDescriptor, ByVal data As String) As Boolean
    ReadOnly Property Childs() As IPACTwareProjectNodeCollection
    ReadOnly Property Parents() As IPACTwareProjectNodeCollection
    Function GetPrintStream(ByVal type As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Function ForceLoad() As Boolean
    '-----------------------------
    Function AddEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareProjectNodeEvents) As Boolean
    ''' <summary>
    ''' Observers are typed As Object, so no interface is checked at compile time.
    ''' </summary>
    Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean
    Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean

    ''' <summary>
    ''' This is the pair that the Obsolete message on ObjectPointer names as its replacement.
    ''' </summary>
    Function GetObjectPointer() As Object
    Sub ReleaseObjectPointer()

    Event OnDeviceNameChanged As ProjectNodeActionEventHandler
    ReadOnly Property DeviceName() As String
    Event OnSortKeyChanged As ProjectNodeActionEventHandler
    Property SortKey As String

    'Private dialog handling
    Event OnPrivateDialogsEnabledChanged As ProjectNodeActionEventHandler
    Property PrivateDialogsEnabled As Boolean
    ''' <summary>
    ''' Visible has no change event here, unlike SortKey and PrivateDialogsEnabled;
    ''' IPACTwareProjectNodeEvents declares an OnVisible callback.
    ''' </summary>
    Property Visible As Boolean
End Interface
