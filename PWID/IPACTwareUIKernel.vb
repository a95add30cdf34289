''' <summary>
''' User-interface kernel contract. It shows MDI, modal, message-box, device-menu and progress
''' windows for a requesting IPACTwareDescriptor and returns a string id, while GetWindowControl
''' returns the IPACTwareWindow itself. IPACTwareUIKernelEvents callbacks take a seqid with a window
''' or menu item. The ...Allowed events pass args that inherit IActionAllowedEventArgs.
''' </summary>
Public Interface IPACTwareUIKernel
    '--------------------------------------
    Function AddEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareUIKernelEvents) As Boolean

    '-----------------------------------------------
    Function PACTwareKernel() As IPACTwareKernel

    ''' <summary>
    ''' Eine Anwendung im MDI Containerfenster anzeigen
    ''' </summary>
    ''' <param name="src">Quelle der Funktionsanforderung</param>
    ''' <param name="uityp">Typ der Benutzerschnittstelle</param>
    ''' <param name="typinfo">Konfiguration der Benutzerschnittstelle</param>
    ''' <returns>Seqid</returns>
    Function ShowWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    ''' <summary>
    ''' Has the same parameters as ShowWindow and matches the ShowModalWindowAllowed event and the
    ''' OnShowModalWindow callback.
    ''' </summary>
    Function ShowModalWindow(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    ''' <summary>
    ''' Returns the answer directly; a ShowMessageBoxAllowed handler can set MessageReturn on its
    ''' args.
    ''' </summary>
    Function ShowMessageBox(ByVal src As IPACTwareDescriptor, ByVal message As String, ByVal Title As String, ByVal typ As PACTwareEnumMessageTypes) As PACTwareEnumMessageReturn
    Function ShowDeviceMenu(ByVal node As IPACTwareProjectNode) As String
    Function ShowProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String
    Function ShowNonModalProgressWindow(ByVal src As IPACTwareDescriptor, ByVal title As String) As String
    ReadOnly Property Language() As Integer
    Event ShowWindowAllowed As ShowWindowAllowedEventHandler
    Event ShowModalWindowAllowed As ShowWindowAllowedEventHandler
    ''' <summary>
    ''' Non-modal progress requests have their own allowed event, while ShowProgressWindow has none.
    ''' </summary>
    Event ShowNonModalProgressWindowAllowed As ShowNonModalProgressWindowEventHandler
    Event ShowMessageBoxAllowed As ShowMessageBoxAllowedEventHandler
    Function GetWindowControl(ByVal src As IPACTwareDescriptor, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As IPACTwareWindow

End Interface
