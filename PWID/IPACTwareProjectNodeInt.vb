''' <summary>
''' Device side of a project node. It exposes the IPACTwareDevice, starts applications and
''' terminates them by refid, and answers function availability and menus. Connect, disconnect,
''' download and upload take no arguments. StartProjectDownload and EndProjectDownload are mirrored
''' by IPACTwareProjectNodeIntEvents.
''' </summary>
Public Interface IPACTwareProjectNodeInt

    '-----------------------------------------------
    ReadOnly Property DeviceObject() As IPACTwareDevice
    ''' <summary>
    ''' Unlike most sink registrations here, these two return Object, not Boolean.
    ''' </summary>
    Function AddEventSink(ByVal sink As IPACTwareProjectNodeIntEvents) As Object
    Function RemoveEventSink(ByVal sink As IPACTwareProjectNodeIntEvents) As Object
    Function StartApplication(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Function TerminateApplication(ByVal refid As String) As Object
    Function FunctionAvailable(ByVal typ As PACTwareEnumNodeFunction) As Object
    Function GetMenu(ByVal type As PACTwareEnumMenuTyp) As IPACTwareMenu
    Function Cancel() As Boolean
    Function StartProjectDownload() As Boolean
    Function EndProjectDownload() As Boolean
    Function Connect() As Boolean
    Function Disconnect() As Boolean
    Function Download() As Boolean
    Function Upload() As Boolean

End Interface
