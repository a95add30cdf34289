''' <summary>
''' Repeats GetObjectPointer and ReleaseObjectPointer from IPACTwareProjectNode without inheriting
''' it.
''' </summary>
Public Interface IPACTwareProjectNode3

    Sub ReleaseObjectPointer()
    Function GetObjectPointer() As Object
    Function SetTagname(ByVal tagname As String) As Boolean

    ReadOnly Property Address() As String
    ReadOnly Property DeviceChangeState() As PACTwareEnumDeviceChangeState
    ReadOnly Property ProjectNodeState() As PACTwareEnumProjectNodeState

    ''' <summary>
    ''' Sinks registered here receive OnAddress, OnDeviceChangeState and OnProejctNodeState
    ''' callbacks that mirror the three read-only properties above, each giving the old and new
    ''' values.
    ''' </summary>
    Function AddEventSink3(ByVal sink As IPACTwareProjectNodeEvents3) As Boolean
    Function RemoveEventSink3(ByVal sink As IPACTwareProjectNodeEvents3) As Boolean


End Interface
