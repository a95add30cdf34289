' Acts as the FDT frame object that DTMs call back into: it receives their events, answers their
' topology, dialog, data-set and ActiveX requests, and routes each call to the project node it
' concerns. Callbacks carry either a systemtag or an invoke id. Invoke ids are mapped back to
' systemtags through keyed collections that other code fills with the Add* methods before starting
' an operation and empties with the Remove* methods, and tags starting with '-' are dummy tags
' from GetDummyTag. Where a node callback exists, the resolved clsProjectNode is called first,
' then CallObserverCallback passes the same event to registered observers, filtered by tag or
' broadcast when the tag is empty. Window work is posted to the GUI thread through PWDOInt, and
' the thread that ran the constructor is taken as the GUI thread for modal dialogs.
Imports PWUtil4
Imports PWCategoryInfo
Imports Jigfdt.Fdt100
Imports System.Xml
Imports AxPACTwareHelper


''' <summary>
''' One instance is the sink for all DTMs, so no callback knows its sender directly; every handler
''' recovers the node from the systemtag or invoke id it receives, and every interface method
''' catches its own exceptions and reports them through ShowExeption.
''' </summary>
Public Class clsFDTContainer
    Implements Jigfdt.Fdt100.IFdtContainer, Jigfdt.Fdt100.IDtmEvents, Jigfdt.Fdt100.IDtmEvents2, Jigfdt.Fdt100.IFdtDialog, Jigfdt.Fdt100.IFdtTopology, Jigfdt.Fdt100.IFdtActiveX, Jigfdt.Fdt100.IFdtActiveX2, Jigfdt.Fdt100.IDtmScanEvents, Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents, Jigfdt.Fdt100.IDtmSingleInstanceDataAccessEvents, Jigfdt.Fdt100.IDtmAuditTrailEvents, Jigfdt.Fdt100.IDtmRedundancyEvents

#Region " Enumerations "

    ''' <summary>
    ''' Selects which interface CallObserverFunction casts the observer to; an observer that does
    ''' not implement the chosen interface is skipped and counts as not called.
    ''' </summary>
    Private Enum EnumObserverCallbackInterface
        IDtmEvents = 0
        IDtmEvents2
        IDtmScanEvents
        IDtmAuditTrailEvents
        IDtmRedundancyEvents
        IDtmSingleDeviceDataAccessEvents
        IDtmSingleInstanceDataAccessEvents
    End Enum

    ''' <summary>
    ''' Names the single method to call on the chosen interface; CallObserverFunction accepts only
    ''' the members listed under that interface's Select, and any other combination is logged as
    ''' unsupported and returns False.
    ''' </summary>
    Private Enum EnumObserverCallback
        'IDtmEvents
        IDtmEvents_OnProgress
        IDtmEvents_OnApplicationClosed
        IDtmEvents_OnChannelFunctionChanged
        IDtmEvents_OnDownloadFinished
        IDtmEvents_OnErrorMessage
        IDtmEvents_OnFunctionChanged
        IDtmEvents_OnInvokedFunctionFinished
        IDtmEvents_OnNavigation
        IDtmEvents_OnOnlineStateChanged
        IDtmEvents_OnParameterChanged
        IDtmEvents_OnPreparedToRelease
        IDtmEvents_OnPreparedToReleaseCommunication
        IDtmEvents_OnPrint
        IDtmEvents_OnScanResponse
        IDtmEvents_OnUploadFinished
        'IDtmEvents2
        IDtmEvents2_OnStateChanged
        'IDtmScanEvents
        IDtmScanEvents_OnScanHardwareResponse
        'Not anymore supported!
        IDtmScanEvents_OnScanResponse
        'IDtmAuditTrailEvents
        IDtmAuditTrailEvents_OnAuditTrailEvent
        IDtmAuditTrailEvents_OnEndTransaction
        IDtmAuditTrailEvents_OnStartTransaction
        'IDtmRedundancyEvents
        IDtmRedundancyEvents_OnRemovedRedundantChild
        IDtmRedundancyEvents_OnAddedRedundantChild
        'IDtmSingleDeviceDataAccessEvents
        IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged
        IDtmSingleDeviceDataAccessEvents_OnItemListResponse
        IDtmSingleDeviceDataAccessEvents_OnReadResponse
        IDtmSingleDeviceDataAccessEvents_OnWriteResponse
        'IDtmSingleInstanceDataAccessEvents
        IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged
    End Enum
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Empty-document template, loaded once here and returned by GetDtmInfoList when no catalogue
    ''' entry contributes DTM information.
    ''' </summary>
    Private m_EmptyXml As String = ""
    ''' <summary>
    ''' Id of the thread that ran the constructor. The modal-dialog requests compare the calling
    ''' thread against it to choose between calling the UI kernel directly and marshalling through
    ''' PWDOInt.GuiThreadInvoke, so the container has to be built on the GUI thread.
    ''' </summary>
    Private m_ManagedThreadId As Integer = 0

    Public Sub New()
        m_EmptyXml = LoadXmlFile("PWEmpty.xml", False, True)
        m_DeletedNodes = New clsCollection
        m_DummyDtmCol = New clsCollection
        m_LoadErrorDtmCol = New clsCollection
        m_InvokeFunctionCol = New clsCollection
        m_ActiveCloseUiActionCol = New clsCollection
        m_SuppressActiveXCol = New clsCollection
        m_ManagedThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId
    End Sub
#End Region

    '*********************************** ACTIVEX ************************************
#Region " ActiveX Functionality "
    ''' <summary>
    ''' Component that a channel path uses for the project root instead of a systemtag; CreateChild,
    ''' GetChildNodes and MoveChild test the last parsed component against it.
    ''' </summary>
    Private Const CROOT As String = "ROOT"

    ''' <summary>
    ''' Runs on the GUI thread after CloseActiveXControlRequest or CloseChannelActiveXControlRequest
    ''' has posted it. It unloads the window only if the window collection still knows the id,
    ''' because the window may have closed between posting and running.
    ''' </summary>
    Private Sub AsyncCloseActiveXControlRequest(ByVal wndid As String)
        Dim rc As Boolean = False

        Try
            TraceIn(Nothing, Nothing)

            'Close the window with given windowId
            Dim wnd As PWID.IPACTwareWindow = Nothing
            ' The window collection lookup may throw for an unknown id; the empty Catch turns that
            ' into "no window", so a window that has already gone is not reported as an error.
            Try
                wnd = PWPOWindowCol.Item(modFDT12Utils.AddBraces(wndid))
            Catch
            End Try
            If Not wnd Is Nothing Then
                wnd.Unload()
            End If

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' GUI-thread half of the non-modal open requests: resolves the tag in the project collection
    ''' again and asks the UI kernel for a parameter window, passing the DTM's functionCall XML. For
    ''' channel requests the tag passed in is the channel's own id, not the device tag.
    ''' </summary>
    Private Sub AsyncOpenActiveXControlRequest(ByVal systemtag As String, ByVal functionCall As String)
        Try
            TraceIn(Nothing, Nothing)

            ' The CType runs on a value that is Nothing for an unknown tag; the check that follows
            ' then skips the window.
            Dim desc As PWID.IPACTwareDescriptor = CType(PWBO.Project.Collection.Item(systemtag), PWID.IPACTwareDescriptor)
            If Not desc Is Nothing Then
                If PWPOUiKernel.ShowWindow(desc, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, functionCall) <> "" Then
                End If

            End If

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Brings an already-created window forward; it is posted when an open request finds a
    ''' parameter control with the same function id.
    ''' </summary>
    Private Sub AsyncShowWindow(ByVal wnd As PWID.IPACTwareWindow)
        Try
            TraceIn(Nothing, Nothing)

            wnd.Show()

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Delegates matching the Async* methods, so that the request handlers can pass them, with
    ''' their arguments, to PWDOInt's GUI-thread invoke methods.
    ''' </summary>
    Private Delegate Sub AsyncCloseActiveXControlRequestDelegate(ByVal wndid As String)
    Private Delegate Sub AsyncOpenActiveXControlRequestDelegate(ByVal systemtag As String, ByVal functionCall As String)
    Private Delegate Sub AsyncShowWindowDelegate(ByVal wnd As PWID.IPACTwareWindow)
    ''' <summary>
    ''' Matches PWPOUiKernel.ShowModalWindow. Because it is a Sub, the string ShowModalWindow
    ''' returns is dropped, which is why the off-thread dialog path cannot use that result.
    ''' </summary>
    Private Delegate Sub AsyncShowModalWindowDelegate(ByVal src As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String)

    ''' <summary>
    ''' Systemtags whose ActiveX open requests are currently refused. Each tag is stored as both key
    ''' and value, so a non-empty lookup result in the open handlers means the tag is listed.
    ''' </summary>
    Private m_SuppressActiveXCol As clsCollection

    ''' <summary>
    ''' Pair each call with RemoveNodeFromSuppressActiveXList. While the tag stays listed,
    ''' OpenActiveXControlRequest, OpenDialogActiveXControlRequest and both channel variants only
    ''' log the request and return False.
    ''' </summary>
    Friend Sub AddNodeToSuppressActiveXList(ByVal systemtag As String)
        SyncLock Me.m_SuppressActiveXCol.SyncRoot
            Me.m_SuppressActiveXCol.Add(systemtag, systemtag, Nothing, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lifts the suppression; it takes the same lock the open handlers hold while reading the list.
    ''' </summary>
    Friend Sub RemoveNodeFromSuppressActiveXList(ByVal systemtag As String)
        SyncLock Me.m_SuppressActiveXCol.SyncRoot
            Me.m_SuppressActiveXCol.Remove(systemtag)
        End SyncLock
    End Sub

#End Region
    '*********************************** ACTIVEX ************************************


    '******************************* NAVIGATION *************************************
#Region " Navigation Functionality "
    ''' <summary>
    ''' Window ids for which a close has already been posted. The close handlers post an unload only
    ''' when AddActiveXCloseRequest accepts the id, and RemoveUi takes the id out again once the
    ''' window is removed.
    ''' </summary>
    Private m_ActiveCloseUiActionCol As clsCollection

    'release for redirected dtms is done in download
    Private m_UiCol As New clsCollection

    ''' <summary>
    ''' Maps a UI/window id to the systemtag that opened it. OnApplicationClosed looks the id up
    ''' upper-cased and passed through AddBraces, so ids need to be registered in that form to be
    ''' found.
    ''' </summary>
    Friend Sub AddUi(ByVal systemtag As String, ByVal uiid As String)
        Me.m_UiCol.Add(systemtag, uiid, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Drops both the UI entry and any pending close marker for the same id, keeping the two
    ''' collections in step, so a later window that reuses the id can be closed again.
    ''' </summary>
    Friend Sub RemoveUi(ByVal uiid As String)
        Me.m_UiCol.Remove(uiid)
        SyncLock Me.m_ActiveCloseUiActionCol.SyncRoot
            Me.m_ActiveCloseUiActionCol.Remove(uiid)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns what clsCollection.Add reports for the window id; both close handlers treat False as
    ''' "do not post another close".
    ''' </summary>
    Friend Function AddActiveXCloseRequest(ByVal windowid As String) As Boolean
        Dim result As Boolean = False

        SyncLock Me.m_ActiveCloseUiActionCol.SyncRoot
            result = Me.m_ActiveCloseUiActionCol.Add(windowid, windowid, Nothing, Nothing)
        End SyncLock

        Return result
    End Function

#End Region
    '******************************* NAVIGATION *************************************

    '****************************** OBSERVER ****************************************
#Region " Observer Functionality "

    ''' <summary>
    ''' Casts Observer to the interface named by interfacetype and calls the method named by
    ''' callbacktype, converting the untyped args with CStr, CShort and CBool as that method's
    ''' parameters need. Returns True only when the observer implements the interface, the pair is
    ''' listed, and the call does not throw. Exceptions from the observer are logged and swallowed,
    ''' so one failing observer does not stop the others in CallObserverCallback.
    ''' </summary>
    Private Function CallObserverFunction(ByVal interfacetype As EnumObserverCallbackInterface, ByVal callbacktype As EnumObserverCallback, ByRef Observer As Object, ByRef arg1 As Object, ByRef arg2 As Object, ByRef arg3 As Object, ByRef arg4 As Object) As Boolean
        Dim result As Boolean = False

        Select Case interfacetype
            Case EnumObserverCallbackInterface.IDtmEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmEvents)
                    ' Set before the call, so a successful call leaves True; the Case Else and the
                    ' Catch reset it.
                    result = True
                    Try
                        Select Case callbacktype
                            ' arg3 and arg4 are used only by OnProgress (percent and show flag);
                            ' every other callback reads at most arg1 and arg2.
                            Case EnumObserverCallback.IDtmEvents_OnProgress : Events.OnProgress(CStr(arg1), CStr(arg2), CShort(arg3), CBool(arg4))
                            Case EnumObserverCallback.IDtmEvents_OnApplicationClosed : Events.OnApplicationClosed(CStr(arg1))
                            Case EnumObserverCallback.IDtmEvents_OnChannelFunctionChanged : Events.OnChannelFunctionChanged(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnDownloadFinished : Events.OnDownloadFinished(CStr(arg1), CBool(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnErrorMessage : Events.OnErrorMessage(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnFunctionChanged : Events.OnFunctionChanged(CStr(arg1))
                            Case EnumObserverCallback.IDtmEvents_OnInvokedFunctionFinished : Events.OnInvokedFunctionFinished(CStr(arg1), CBool(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnNavigation : Events.OnNavigation(CStr(arg1))
                            Case EnumObserverCallback.IDtmEvents_OnOnlineStateChanged : Events.OnOnlineStateChanged(CStr(arg1), CBool(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnParameterChanged : Events.OnParameterChanged(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnPreparedToRelease : Events.OnPreparedToRelease(CStr(arg1))
                            Case EnumObserverCallback.IDtmEvents_OnPreparedToReleaseCommunication : Events.OnPreparedToReleaseCommunication(CStr(arg1))
                            Case EnumObserverCallback.IDtmEvents_OnPrint : Events.OnPrint(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnScanResponse : Events.OnScanResponse(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmEvents_OnUploadFinished : Events.OnUploadFinished(CStr(arg1), CBool(arg2))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmEvents2
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmEvents2 Then
                    Dim Events As Jigfdt.Fdt100.IDtmEvents2
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmEvents2)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmEvents2_OnStateChanged : Events.OnStateChanged(CStr(arg1), CStr(arg2))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmScanEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmScanEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmScanEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmScanEvents)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmScanEvents_OnScanHardwareResponse : Events.OnScanHardwareResponse(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmScanEvents_OnScanResponse : Events.OnScanResponse(CStr(arg1), CStr(arg2))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmAuditTrailEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmAuditTrailEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmAuditTrailEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmAuditTrailEvents)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmAuditTrailEvents_OnAuditTrailEvent : Events.OnAuditTrailEvent(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmAuditTrailEvents_OnEndTransaction : Events.OnEndTransaction(CStr(arg1))
                            Case EnumObserverCallback.IDtmAuditTrailEvents_OnStartTransaction : Events.OnStartTransaction(CStr(arg1))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmRedundancyEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmRedundancyEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmRedundancyEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmRedundancyEvents)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmRedundancyEvents_OnAddedRedundantChild : Events.OnAddedRedundantChild(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmRedundancyEvents_OnRemovedRedundantChild : Events.OnRemovedRedundantChild(CStr(arg1), CStr(arg2))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged : Events.OnDeviceItemListChanged(CStr(arg1))
                            Case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnItemListResponse : Events.OnItemListResponse(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnReadResponse : Events.OnReadResponse(CStr(arg1), CStr(arg2))
                            Case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnWriteResponse : Events.OnWriteResponse(CStr(arg1), CStr(arg2))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
            Case EnumObserverCallbackInterface.IDtmSingleInstanceDataAccessEvents
                If TypeOf (Observer) Is Jigfdt.Fdt100.IDtmSingleInstanceDataAccessEvents Then
                    Dim Events As Jigfdt.Fdt100.IDtmSingleInstanceDataAccessEvents
                    Events = CType(Observer, Jigfdt.Fdt100.IDtmSingleInstanceDataAccessEvents)
                    result = True
                    Try
                        Select Case callbacktype
                            Case EnumObserverCallback.IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged : Events.OnInstanceItemListChanged(CStr(arg1))
                            Case Else
                                result = False
                                ShowData(PROT_ERROR, "Error invoke ObserverObject! Unsupported Function:" & callbacktype.ToString, Nothing, Nothing)
                        End Select
                    Catch ex As Exception
                        result = False
                        ShowData(PROT_ERROR, "Error invoke ObserverObject! Function:" & callbacktype.ToString, Nothing, Nothing)
                    End Try
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Fans one DTM event out to the registered observers. An empty systemtag broadcasts to every
    ''' observer; otherwise only observers whose Id equals the tag are called. Returns True when at
    ''' least one observer accepted the call: with two observers registered for tag "X", one
    ''' implementing IDtmAuditTrailEvents and one not, an OnStartTransaction for "X" gives True.
    ''' </summary>
    Private Function CallObserverCallback(ByVal interfacetype As EnumObserverCallbackInterface, ByVal callbacktype As EnumObserverCallback, ByVal systemtag As String, Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing) As Boolean
        Dim result As Boolean = False
        Dim Observer As clsObserver
        Dim count As Integer
        If Not m_colObjectObservers Is Nothing Then
            ' The matching observers are copied into a local Collection under the lock and called
            ' after it is released. The lock is held only while copying, and an observer that adds
            ' or removes observers during its callback does not change the list being walked.
            Dim observersToCall As New Collection
            SyncLock m_colObjectObservers.SyncRoot
                For count = 1 To m_colObjectObservers.Count
                    Observer = CType(m_colObjectObservers.Item(count, Nothing), clsObserver)
                    'Check if we would call the observer
                    If (systemtag = "") Or (systemtag = Observer.Id) Then
                        'Add observer to collection
                        observersToCall.Add(Observer)
                    End If
                Next
            End SyncLock

            ' Every matching observer is called even after one has returned True; result records
            ' only whether any did.
            For count = 1 To observersToCall.Count
                Observer = CType(observersToCall.Item(count), clsObserver)
                If CallObserverFunction(interfacetype, callbacktype, Observer.Observer, arg1, arg2, arg3, arg4) Then
                    result = True
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Registered observers as clsObserver entries, keyed by the observer's descriptor id followed
    ''' by the node id, so the same observer can be registered once per node.
    ''' </summary>
    Private m_colObjectObservers As New clsCollection
    ''' <summary>
    ''' oObserver must implement PWID.IPACTwareDescriptor because the key is built from its id; a
    ''' failed cast throws to the caller, since this method has no Try. Returns what
    ''' clsCollection.Add reports.
    ''' </summary>
    Public Function AddObserver(ByVal sNodeId As String, ByVal oObserver As Object) As Boolean

        Dim bRet As Boolean = False

        If Not Me.m_colObjectObservers Is Nothing Then
            SyncLock m_colObjectObservers.SyncRoot
                bRet = m_colObjectObservers.Add(New clsObserver(sNodeId, oObserver), CType(oObserver, PWID.IPACTwareDescriptor).id & sNodeId, Nothing, Nothing)
            End SyncLock
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Removes the entries whose observer is this exact object (reference comparison) and whose Id
    ''' equals sNodeId; entries for the same observer on other nodes stay. Returns True if at least
    ''' one entry was removed.
    ''' </summary>
    Public Function DeleteObserver(ByVal sNodeId As String, ByVal oObserver As Object) As Boolean
        Dim observer As clsObserver
        Dim count As Integer

        Dim result As Boolean = False

        If Not Me.m_colObjectObservers Is Nothing Then
            SyncLock m_colObjectObservers.SyncRoot
                ' Walks from the end so that removing by index does not shift entries still to be
                ' visited.
                For count = m_colObjectObservers.Count To 1 Step -1
                    observer = CType(m_colObjectObservers.Item(count, Nothing), clsObserver)
                    If observer.Observer Is oObserver Then
                        'Remove only the observer registered for this id
                        If (observer.Id = sNodeId) Then
                            m_colObjectObservers.Remove(count)
                            result = True
                        End If
                    End If
                Next
            End SyncLock
        End If

        Return result
    End Function

#End Region
    '********************************* OBSERVER ***************************************

    '*********************************** FDT ******************************************
#Region " FDT Functionality "

#Region " Project Tree Structure "
    ''' <summary>
    ''' Systemtags of nodes being deleted; GetChildNodes leaves these out of the child lists it
    ''' reports to DTMs.
    ''' </summary>
    Private m_DeletedNodes As clsCollection

    ''' <summary>
    ''' The tag stays listed until RemoveDeletedNode. While listed it is hidden only from
    ''' GetChildNodes; the other callbacks still resolve it.
    ''' </summary>
    Friend Sub AddDeletedNode(ByVal systemtag As String)
        Me.m_DeletedNodes.Add(systemtag, systemtag, Nothing, Nothing)
    End Sub

    Friend Sub RemoveDeletedNode(ByVal systemtag As String)
        Me.m_DeletedNodes.Remove(systemtag)
    End Sub

#End Region

#Region " Load/Save Project Programm "

    'DTM load errors: Save here the complete dtm information 
    'on load error. these information are used to show the
    'complete dtm error message. This object (is only a dtm
    'with the complete error message information) will be released 
    'after error message was shown or afetr change of the online
    'connection
    Private m_LoadErrorDtmCol As clsCollection

    ''' <summary>
    ''' Keeps the DTM object under its systemtag until OnPreparedToRelease for that tag takes it out
    ''' with GetAndRemoveErrorDtm and releases it.
    ''' </summary>
    Friend Sub AddLoadErrorDtm(ByVal systemtag As String, ByVal dtm As Object)
        SyncLock Me.m_LoadErrorDtmCol.SyncRoot
            Me.m_LoadErrorDtmCol.Add(dtm, systemtag, Nothing, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lookup and removal happen under one lock, so two concurrent calls for the same tag cannot
    ''' both receive the DTM and release it twice; returns Nothing when the tag has no entry.
    ''' </summary>
    Private Function GetAndRemoveErrorDtm(ByVal systemtag As String) As Object
        Dim result As Object = Nothing

        SyncLock Me.m_LoadErrorDtmCol.SyncRoot
            result = Me.m_LoadErrorDtmCol.Item(systemtag, Nothing)
            If Not result Is Nothing Then
                Me.m_LoadErrorDtmCol.Remove(systemtag)
            End If
        End SyncLock

        Return result
    End Function

#End Region

#Region " General "

#Region " Device Type/Channel "
    '*********************** Device type and channels handling **************

    'Compare systemtag and return if it's a dummy tag or not.
    'This is a dummy tag (always), because it is a dynamic created tag for devices wich
    'doesn't exists yet
    Private Function IsDummyTag(ByVal systemtag As String) As Boolean
        ' Only the first character decides: "-1" and "-12" are dummy, "1" and "" are not. A
        ' Nothing tag is logged and treated as not dummy.
        Dim bRet As Boolean = False

        If systemtag Is Nothing Then
            ShowData(PROT_ERROR, "NULL Systemtag not supported!", PWDO, Nothing)
        Else
            If systemtag.Length > 0 Then
                bRet = (systemtag.Substring(0, 1) = "-")
            End If
        End If


        Return bRet
    End Function

    ''' <summary>
    ''' DTMs created for devices not yet in the project, keyed by the negative tag GetDummyTag
    ''' handed out; OnPreparedToRelease releases and removes them.
    ''' </summary>
    Private m_DummyDtmCol As clsCollection
    ''' <summary>
    ''' Starts at 0 and only decreases, so dummy tags handed out by one container do not repeat.
    ''' </summary>
    Private m_DummyDtmNextTag As Integer

    ''' <summary>
    ''' Str gives a negative number no leading space, so the first call returns "-1", the next "-2",
    ''' and each tag begins with "-" as IsDummyTag expects. The DTM is stored under that tag.
    ''' </summary>
    Friend Function GetDummyTag(ByVal dtm As Object) As String
        m_DummyDtmNextTag = m_DummyDtmNextTag - 1
        Dim tag As String = Str(m_DummyDtmNextTag)
        Me.m_DummyDtmCol.Add(dtm, tag, Nothing, Nothing)
        Return tag
    End Function

    ''' <summary>
    ''' Drops the stored DTM reference without releasing it; OnPreparedToRelease is the path that
    ''' both releases and removes.
    ''' </summary>
    Friend Sub RemoveDummyTag(ByVal systemtag As String)
        Me.m_DummyDtmCol.Remove(systemtag)
    End Sub

    ''' <summary>
    ''' Resolves a systemtag to a device project node: first in the project collection, then, only
    ''' when that lookup gives Nothing, among nodes just created and not yet in the project. Returns
    ''' Nothing for an unknown tag or a node of another type, and also when a lookup throws, in
    ''' which case the exception is reported.
    ''' </summary>
    Private Function GetProjectNodeBySystemtag(ByVal systemtag As String) As clsProjectNode
        Dim result As clsProjectNode = Nothing

        Try
            TraceIn(Nothing, Nothing)

            Dim tmpdesc As PWID.IPACTwareProjectNode = PWBO.Project.Collection.Item(systemtag)

            If TypeOf tmpdesc Is clsProjectNode Then
                result = CType(tmpdesc, clsProjectNode)

            Else
                If tmpdesc Is Nothing Then
                    ' Stops at the first node with this id whatever its type; a matching node that
                    ' is not a clsProjectNode ends the search with Nothing.
                    For Each objNode As PWID.IPACTwareProjectNode In PWDOInt.NewCreatedNodeList
                        If CType(objNode, PWID.IPACTwareDescriptor).id = systemtag Then
                            If TypeOf objNode Is clsProjectNode Then
                                result = CType(objNode, clsProjectNode)
                            Else
                                Exit For
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If

            TraceOut(Nothing, Nothing, Nothing)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
#End Region

#Region " Open/Send/Redownload "

    ''' <summary>
    ''' Maps an upload/download invoke id to its systemtag. OnUploadFinished and OnDownloadFinished
    ''' upper-case the id before the lookup, and the entry stays until RemoveUpDownload.
    ''' </summary>
    Private m_UpDownloadCol As New clsCollection

    ''' <summary>
    ''' Same mapping for diagnosis requests, read by OnItemListResponse and OnReadResponse and
    ''' cleared only through RemoveDiagnosisRequest.
    ''' </summary>
    Private m_DiagnosisRequestCollection As New clsCollection

    Friend Sub AddUpDownload(ByVal systemtag As String, ByVal invokeid As String)
        Me.m_UpDownloadCol.Add(systemtag, invokeid, Nothing, Nothing)
    End Sub

    Friend Sub RemoveUpDownload(ByVal invokeid As String)
        Me.m_UpDownloadCol.Remove(invokeid)
    End Sub

    Friend Sub AddDiagnosisRequest(ByVal systemtag As String, ByVal invokeid As String)
        Me.m_DiagnosisRequestCollection.Add(systemtag, invokeid, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns what clsCollection.Remove reports for the id.
    ''' </summary>
    Friend Function RemoveDiagnosisRequest(ByVal invokeId As String) As Boolean
        Return Me.m_DiagnosisRequestCollection.Remove(invokeId)
    End Function

#End Region

#End Region

#End Region
    '*********************************** FDT ******************************************

#Region " Interface Jigfdt.Fdt100.IDtmEvents "
    '******************************************** DtmEvents ******************************
    Private m_InvokeFunctionCol As clsCollection
    ''' <summary>
    ''' Parameter order differs from the other Add* helpers: invokeid comes first and becomes the
    ''' key, with the systemtag as value. OnInvokedFunctionFinished upper-cases the id before the
    ''' lookup, so registering it in upper case keeps the two forms equal.
    ''' </summary>
    Friend Sub AddInvokeFunction(ByVal invokeid As String, ByVal systemtag As String)
        SyncLock Me.m_InvokeFunctionCol.SyncRoot
            Me.m_InvokeFunctionCol.Add(systemtag, invokeid, Nothing, Nothing)
        End SyncLock
    End Sub
    Friend Sub RemoveInvokeFunction(ByVal invokeid As String)
        SyncLock Me.m_InvokeFunctionCol.SyncRoot
            Me.m_InvokeFunctionCol.Remove(invokeid)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns "" when the id is not registered, which makes OnInvokedFunctionFinished skip the
    ''' node callback.
    ''' </summary>
    Private Function GetSystemTagByInvokedFunction(ByVal invokeid As String) As String
        Dim result As String = ""

        SyncLock Me.m_InvokeFunctionCol.SyncRoot
            result = CStr(Me.m_InvokeFunctionCol.Item(invokeid, ""))
        End SyncLock

        Return result
    End Function

#Region " OnApplicationClosed "
    ''' <summary>
    ''' Unlike the other invoke-id callbacks, the id is looked up in m_UiCol and passed through
    ''' AddBraces after upper-casing. When no node is found an error is logged, and the observers
    ''' still get the event; with an empty tag, every observer implementing IDtmEvents receives it.
    ''' </summary>
    Private Sub IDtmEvents_OnApplicationClosed(ByVal invokeid As String) Implements Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed
        Try
            Dim desc As clsProjectNode = Nothing

            invokeid = UCase(invokeid)
            Dim systemtag As String = CStr(m_UiCol.Item(AddBraces(invokeid), ""))

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnApplicationClosed", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnApplicationClosed(invokeid)
            Else
                ShowData(PROT_ERROR, "Invalid invokeid received <" & invokeid & ">", Nothing, Nothing)
            End If

            ' Observers get the upper-cased id without braces.
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnApplicationClosed, systemtag, invokeid)

            TraceCallbackFDTOut("IDtmEvents->OnApplicationClosed", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnChannelFunctionChanged "
    ''' <summary>
    ''' No node callback exists for this event; the node is resolved only for tracing, and observers
    ''' registered for the tag get the tag and the channel path.
    ''' </summary>
    Private Sub IDtmEvents_OnChannelFunctionChanged(ByVal systemtag As String, ByVal channelPath As String) Implements Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnChannelFunctionChanged", desc)

            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnChannelFunctionChanged, systemtag, systemtag, channelPath)

            TraceCallbackFDTOut("IDtmEvents->OnChannelFunctionChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnDownloadFinished "
    ''' <summary>
    ''' The invoke id maps to a systemtag through m_UpDownloadCol, and the entry is not removed
    ''' here. An unknown id gives an empty tag, which skips the node and broadcasts to every
    ''' IDtmEvents observer.
    ''' </summary>
    Private Sub IDtmEvents_OnDownloadFinished(ByVal invokeid As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished
        Try
            Dim desc As clsProjectNode = Nothing
            Dim systemtag As String = ""

            invokeid = UCase(invokeid)
            systemtag = CStr(Me.m_UpDownloadCol.Item(invokeid, ""))

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnDownloadFinished", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnDownloadFinished(invokeid, success)
            End If


            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnDownloadFinished, systemtag, invokeid, success)

            TraceCallbackFDTOut("IDtmEvents->OnDownloadFinished", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnErrorMessage "
    Private Sub IDtmEvents_OnErrorMessage(ByVal systemtag As String, ByVal errorMessage As String) Implements Jigfdt.Fdt100.IDtmEvents.OnErrorMessage
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnErrorMessage", desc)

            ' Normalises line breaks: every LF first becomes CRLF, then a doubled CR collapses to
            ' one. "a<LF>b" becomes "a<CR><LF>b", and an existing "a<CR><LF>b" passes through
            ' "a<CR><CR><LF>b" and returns to "a<CR><LF>b".
            errorMessage = Replace(Replace(errorMessage, vbLf, vbCrLf), vbCr & vbCr, vbCr)

            ' With a resolved node the error is filed against that node; otherwise it is filed
            ' against the container's own descriptor PWDO with the tag prefixed, so dummy and
            ' unknown tags still leave a trace.
            If Not desc Is Nothing Then
                'The object the occured the error
                PWBOError.Add(desc, errorMessage)

                ShowData(PROT_ERROR, errorMessage, desc, Nothing)
            Else
                PWBOError.Add(CType(PWDO, PWID.IPACTwareDescriptor), "Tag: " & systemtag & " Error: " & errorMessage)

                ShowData(PROT_ERROR, "Tag: " & systemtag & " Error: " & errorMessage, Nothing, Nothing)
            End If


            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnErrorMessage, systemtag, systemtag, errorMessage)

            TraceCallbackFDTOut("IDtmEvents->OnErrorMessage", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnFunctionChanged "
    Private Sub IDtmEvents_OnFunctionChanged(ByVal systemtag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnFunctionChanged", desc)

            ' The node is notified before the observers, here and in the callbacks that follow, so
            ' observers see a node that has already handled the event.
            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnFunctionChanged()
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnFunctionChanged, systemtag, systemtag)

            TraceCallbackFDTOut("IDtmEvents->OnFunctionChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnInvokedFunctionFinished "
    ''' <summary>
    ''' The systemtag comes from m_InvokeFunctionCol and is used only for the node callback.
    ''' Observers are always called with an empty tag, so every IDtmEvents observer gets every
    ''' finished invocation. The entry is left for RemoveInvokeFunction.
    ''' </summary>
    Private Sub IDtmEvents_OnInvokedFunctionFinished(ByVal invokeid As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished
        Try
            Dim desc As clsProjectNode = Nothing
            Dim systemtag As String = ""

            invokeid = invokeid.ToUpper

            systemtag = Me.GetSystemTagByInvokedFunction(invokeid)

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnInvokedFunctionFinished", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnInvokedFunctionFinished(invokeid, success)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnInvokedFunctionFinished, "", invokeid, success)

            TraceCallbackFDTOut("IDtmEvents->OnInvokedFunctionFinished", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnNavigation "
    ''' <summary>
    ''' As with OnChannelFunctionChanged, there is no node callback; only observers registered for
    ''' the tag are told.
    ''' </summary>
    Private Sub IDtmEvents_OnNavigation(ByVal systemtag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnNavigation
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnNavigation", desc)

            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnNavigation, systemtag, systemtag)

            TraceCallbackFDTOut("IDtmEvents->OnNavigation", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnOnlineStateChanged "
    ''' <summary>
    ''' The dummy-tag check keeps DTMs of not-yet-created devices away from the project lookup;
    ''' their online state reaches only observers registered under the dummy tag itself.
    ''' </summary>
    Private Sub IDtmEvents_OnOnlineStateChanged(ByVal systemtag As String, ByVal onlineState As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnOnlineStateChanged", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnOnlineStateChanged(onlineState)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnOnlineStateChanged, systemtag, systemtag, onlineState)

            TraceCallbackFDTOut("IDtmEvents->OnOnlineStateChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnParameterChanged "
    ''' <summary>
    ''' The parameter string is passed unchanged to both the node and the observers.
    ''' </summary>
    Private Sub IDtmEvents_OnParameterChanged(ByVal systemtag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IDtmEvents.OnParameterChanged
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnParameterChanged", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnParameterChanged(parameter)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnParameterChanged, systemtag, systemtag, parameter)

            TraceCallbackFDTOut("IDtmEvents->OnParameterChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnPreparedToRelease "
    ''' <summary>
    ''' Handles three cases. A tag holding a load-error DTM has that DTM released here. A real tag
    ''' has its node prepare the release, and a missing node means it is already unloaded. A dummy
    ''' tag has its DTM taken from m_DummyDtmCol, released and removed. Observers are called in
    ''' every case.
    ''' </summary>
    Public Sub OnPreparedToRelease(ByVal systemtag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease
        Try
            Dim desc As clsProjectNode = Nothing
            Dim DtmElement As Object = Nothing

            If Not IsDummyTag(systemtag) Then
                'Check for DTM which are not created because of error on load and
                'on preparedToRelease we get also dummy tags (and real), so we
                'only release dtm wich are not create because of error. (all others
                'are handled on close/remove device type)
                DtmElement = Me.GetAndRemoveErrorDtm(systemtag)
                If DtmElement Is Nothing Then
                    desc = Me.GetProjectNodeBySystemtag(systemtag)
                End If
            End If

            TraceCallbackFDTIn("IDtmEvents->OnPreparedToRelease", desc)

            ' IsDummyTag is tested again because DtmElement and desc were set only for real tags.
            If Not IsDummyTag(systemtag) Then

                If DtmElement Is Nothing Then
                    'Real systemtag
                    If Not desc Is Nothing Then
                        desc.CallbackIDtmEvents_OnPreparedToRelease()
                    Else
                        'Dtm already unloaded! OK
                    End If
                Else
                    'Release the DTM which was not created because of an error on load
                    ReleaseComDtm(DtmElement)
                End If
            Else
                'Dummy systemtag
                Dim DummyDtm As Jigfdt.Fdt100.IDtm
                ' A failed lookup or cast means no dummy DTM is held for this tag, so nothing is
                ' released.
                Try
                    DummyDtm = CType(Me.m_DummyDtmCol.Item(systemtag, Nothing), Jigfdt.Fdt100.IDtm)
                Catch
                    DummyDtm = Nothing
                End Try

                If Not DummyDtm Is Nothing Then
                    ReleaseComDtm(DummyDtm)
                    ' Removed after release, so a repeated event for the same dummy tag finds
                    ' nothing.
                    Me.m_DummyDtmCol.Remove(systemtag)
                    DummyDtm = Nothing
                End If
            End If

            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnPreparedToRelease, systemtag, systemtag)

            TraceCallbackFDTOut("IDtmEvents->OnPreparedToRelease", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnPreparedToReleaseCommunication "
    ''' <summary>
    ''' Lets the node drop its communication link before observers for the tag hear of it.
    ''' </summary>
    Public Sub OnPreparedToReleaseCommunication(ByVal systemtag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnPreparedToReleaseCommunication", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnPreparedToReleaseCommunication()
            End If

            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnPreparedToReleaseCommunication, systemtag, systemtag)

            TraceCallbackFDTOut("IDtmEvents->OnPreparedToReleaseCommunication", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnPrint "
    Private Sub IDtmEvents_OnPrint(ByVal systemtag As String, ByVal functionCall As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPrint
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnPrint", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnPrint(functionCall)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnPrint, systemtag, systemtag, functionCall)

            TraceCallbackFDTOut("IDtmEvents->OnPrint", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnProgress "
    Private Sub IDtmEvents_OnProgress(ByVal systemtag As String, ByVal title As String, ByVal percent As Short, ByVal Show As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnProgress
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnProgress", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnProgress(title, percent, Show)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnProgress, systemtag, systemtag, title, percent, Show)

            TraceCallbackFDTOut("IDtmEvents->OnProgress", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnScanResponse "
    'IDtmEvents
    Private Sub IDtmEvents_OnScanResponse(ByVal invokeid As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmEvents.OnScanResponse
        Try
            Dim desc As clsProjectNode = Nothing
            TraceCallbackFDTIn("IDtmEvents->OnScanResponse", desc)

            ' Scan responses carry no systemtag and no mapping is kept for them, so no node is
            ' resolved and all IDtmEvents observers get the upper-cased id and the response.
            invokeid = UCase(invokeid)
            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnScanResponse, "", invokeid, response)

            TraceCallbackFDTOut("IDtmEvents->OnScanResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub
#End Region

#Region " OnUploadFinished "
    ''' <summary>
    ''' Uses the same invoke-id mapping as OnDownloadFinished; the trace line also records the id
    ''' and the success flag.
    ''' </summary>
    Private Sub IDtmEvents_OnUploadFinished(ByVal invokeid As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnUploadFinished
        Try
            Dim desc As clsProjectNode = Nothing
            Dim systemtag As String = ""

            invokeid = UCase(invokeid)
            systemtag = CStr(Me.m_UpDownloadCol.Item(invokeid, ""))

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmEvents->OnUploadFinished InvokeId=" & invokeid & ", Success=" & success.ToString, desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents_OnUploadFinished(invokeid, success)
            End If

            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents, EnumObserverCallback.IDtmEvents_OnUploadFinished, systemtag, invokeid, success)

            TraceCallbackFDTOut("IDtmEvents->OnUploadFinished", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub

#End Region

#End Region

#Region " Interface Jigfdt.Fdt100.IDtmEvents2 "

    Public Sub OnStateChanged(ByVal systemTag As String, ByVal xmldoc As String) Implements Jigfdt.Fdt100.IDtmEvents2.OnStateChanged
        'This event is triggered by a device instance only and indicates that some configuration data has been changed. If opened, a device instance has to reread all its cached data.
        'param systemTag The systemtag to identify the receiving DTM.

        Try
            Dim desc As clsProjectNode = Nothing
            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmEvents2->OnStateChanged", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmEvents2_OnStateChanged(xmldoc)
            End If


            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents2, EnumObserverCallback.IDtmEvents2_OnStateChanged, systemTag, systemTag, xmldoc)

            TraceCallbackFDTOut("IDtmEvents2->OnStateChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub

#End Region

#Region " Additional interface implementations "

    ''' <summary>
    ''' No node handles redundancy changes; the event reaches only observers registered under the
    ''' tag, with the channel path as second argument.
    ''' </summary>
    Public Function OnAddedRedundantChild(ByVal systemTag As String, ByVal channelPath As String) As Boolean Implements Jigfdt.Fdt100.IDtmRedundancyEvents.OnAddedRedundantChild
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmRedundancyEvents->OnAddedRedundantChild", desc)

            CallObserverCallback(EnumObserverCallbackInterface.IDtmRedundancyEvents, EnumObserverCallback.IDtmRedundancyEvents_OnAddedRedundantChild, systemTag, systemTag, channelPath)

            TraceCallbackFDTOut("IDtmRedundancyEvents->OnAddedRedundantChild", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Function

    Public Function OnRemovedRedundantChild(ByVal systemTag As String, ByVal channelPath As String) As Boolean Implements Jigfdt.Fdt100.IDtmRedundancyEvents.OnRemovedRedundantChild
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmRedundancyEvents->OnRemovedRedundantChild", desc)

            CallObserverCallback(EnumObserverCallbackInterface.IDtmRedundancyEvents, EnumObserverCallback.IDtmRedundancyEvents_OnRemovedRedundantChild, systemTag, systemTag, channelPath)

            TraceCallbackFDTOut("IDtmRedundancyEvents->OnRemovedRedundantChild", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' Carries an invoke id rather than a tag, and no mapping is kept for scans, so the response is
    ''' broadcast to every IDtmScanEvents observer with the id as received, not upper-cased.
    ''' </summary>
    Public Sub OnScanHardwareResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmScanEvents.OnScanHardwareResponse
        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IDtmScanEvents->OnScanHardwareResponse", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmScanEvents, EnumObserverCallback.IDtmScanEvents_OnScanHardwareResponse, "", invokeId, response)

            TraceCallbackFDTOut("IDtmScanEvents->OnScanHardwareResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Dispatched exactly like OnScanHardwareResponse, to the IDtmScanEvents observers that also
    ''' implement this method.
    ''' </summary>
    Public Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmScanEvents.OnScanResponse
        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IDtmScanEvents->OnScanResponse", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmScanEvents, EnumObserverCallback.IDtmScanEvents_OnScanResponse, "", invokeId, response)

            TraceCallbackFDTOut("IDtmScanEvents->OnScanResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

    End Sub

    'Obsolete interface
    Public Sub OnDeviceItemListChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged
        Try
            Dim desc As clsProjectNode = Nothing
            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnDeviceItemListChanged", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents, EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged, systemTag, systemTag)

            TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnDeviceItemListChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    'Obsolete interface
    Public Sub OnItemListResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnItemListResponse
        Try
            Dim desc As clsProjectNode = Nothing
            Dim systemtag As String = ""

            ' The invoke id maps to a systemtag through m_DiagnosisRequestCollection; the node
            ' receives only the id, while observers also receive the response XML.
            invokeId = UCase(invokeId)

            systemtag = CStr(Me.m_DiagnosisRequestCollection.Item(invokeId, ""))

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnItemListResponse", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmSingleDeviceDataAccessEvents_OnItemListResponse(invokeId)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents, EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnItemListResponse, systemtag, invokeId, response)

            TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnItemListResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    'Obsolete interface
    Public Sub OnReadResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnReadResponse
        Try
            Dim desc As clsProjectNode = Nothing
            Dim systemtag As String = ""

            ' Same mapping and flow as OnItemListResponse; the entry stays until
            ' RemoveDiagnosisRequest.
            invokeId = UCase(invokeId)

            systemtag = CStr(Me.m_DiagnosisRequestCollection.Item(invokeId, ""))

            If systemtag <> "" AndAlso Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnReadResponse", desc)

            If Not desc Is Nothing Then
                desc.CallbackIDtmSingleDeviceDataAccessEvents_OnReadResponse(invokeId)
            End If

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents, EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnReadResponse, systemtag, invokeId, response)

            TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnReadResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    'Obsolete interface
    Public Sub OnWriteResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnWriteResponse
        ' Write responses are not mapped to a tag, so every IDtmSingleDeviceDataAccessEvents
        ' observer receives them with the id unchanged.
        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnWriteResponse", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents, EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnWriteResponse, "", invokeId, response)

            TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnWriteResponse", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    'Obsolete interface
    Public Sub OnInstanceItemListChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmSingleInstanceDataAccessEvents.OnInstanceItemListChanged
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmSingleInstanceDataAccessEvents->OnInstanceItemListChanged", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleInstanceDataAccessEvents, EnumObserverCallback.IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged, systemTag, systemTag)

            TraceCallbackFDTOut("IDtmSingleInstanceDataAccessEvents->OnInstanceItemListChanged", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub

#End Region

#Region " Code For DTM Information Redirection "

#Region "  Audit Trail "
    ''' <summary>
    ''' Audit entries are not stored here; they reach only observers registered for the tag.
    ''' </summary>
    Public Sub OnAuditTrailEvent(ByVal systemTag As String, ByVal logEntry As String) Implements Jigfdt.Fdt100.IDtmAuditTrailEvents.OnAuditTrailEvent

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmAuditTrailEvents->OnAuditTrailEvent", desc)

            'Callback to observer
            CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents, EnumObserverCallback.IDtmAuditTrailEvents_OnAuditTrailEvent, systemTag, systemTag, logEntry)

            TraceCallbackFDTOut("IDtmAuditTrailEvents->OnAuditTrailEvent", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when at least one observer registered for the tag implements
    ''' IDtmAuditTrailEvents and its call returned without throwing; with no such observer the DTM
    ''' gets False.
    ''' </summary>
    Public Function OnEndTransaction(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IDtmAuditTrailEvents.OnEndTransaction
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmAuditTrailEvents->OnEndTransaction", desc)

            result = CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents, EnumObserverCallback.IDtmAuditTrailEvents_OnEndTransaction, systemTag, systemTag)

            TraceCallbackFDTOut("IDtmAuditTrailEvents->OnEndTransaction", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Same result rule as OnEndTransaction.
    ''' </summary>
    Public Function OnStartTransaction(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IDtmAuditTrailEvents.OnStartTransaction
        Dim result As Boolean = False
        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IDtmAuditTrailEvents->OnStartTransaction", desc)

            result = CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents, EnumObserverCallback.IDtmAuditTrailEvents_OnStartTransaction, systemTag, systemTag)

            TraceCallbackFDTOut("IDtmAuditTrailEvents->OnStartTransaction", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
#End Region

#End Region

#Region " FDT - Function called by Windows-Application "
    '*********************************** FDT ******************************************

    Private Function OpenActiveXControlRequest(ByVal systemtag As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.OpenActiveXControlRequest
        ' Returns True only when a new parameter window was posted to the GUI thread. It returns
        ' False for a dummy or unknown tag, for a tag on the suppress list, and when a window for
        ' the same function id is already open, in which case that window is shown instead.
        Dim result As Boolean = False

        Try

            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IFdtActiveX->OpenActiveXControlRequest", desc)

            'Small workaround to avoid opening ActiveX if a function-call was invoked
            'in the same event
            SyncLock m_SuppressActiveXCol.SyncRoot
                ' The suppress list stores the tag as its own value, so a non-empty result means
                ' the tag is listed; clearing desc then skips the whole open path.
                If CStr(m_SuppressActiveXCol.Item(systemtag, "")) <> "" Then
                    ShowData(PROT_INFO, "Open ActiveX suppressed. (" & functionCall & ")", Me, desc)
                    desc = Nothing
                End If
            End SyncLock

            If Not desc Is Nothing Then

                Dim pwwin As PWID.IPACTwareWindow = Nothing


                'In FDT 1.2, only functionId is relevant

                Dim xml As New clsXml
                ' Only the function id is read from the request XML. When the root element is
                ' named FDT, the id is read as func:functionId from its first child element;
                ' otherwise it is read as functionId without a context node. Val turns a missing
                ' or non-numeric value into 0 and "12abc" into 12.
                xml.XmlStream = functionCall
                Dim FDTNode As XmlElement = xml.DocumentElement

                Dim functionId As Long

                'ACHTUNG namespaces!
                If FDTNode.Name = "FDT" Then
                    FDTNode = xml.GetFirstChildElement(FDTNode)
                    functionId = CLng(Val(xml.GetInformation("func:functionId", FDTNode, "")))
                Else
                    functionId = CLng(Val(xml.GetInformation("functionId", Nothing, "")))
                End If

                'See if there's already a window
                'Strategy:
                'Loop over all applications and look for the functionId

                result = True


                ' Each application open on this DTM is checked, comparing only ctrlParameter
                ' controls; the first one with the same function id stops the search.
                Dim col_appdata As clsCollection = desc.DTMWrapper.ApplicationCol

                For i As Integer = 1 To col_appdata.Count
                    Dim appdata As clsApplicationDataSet = CType(col_appdata.Item(i, Nothing), clsApplicationDataSet)

                    If TypeOf appdata.Ctrl Is ctrlParameter Then

                        Dim parameter As ctrlParameter = CType(appdata.Ctrl, ctrlParameter)

                        If parameter.FuncId = functionId Then
                            'Already open
                            result = False
                            pwwin = parameter.PactwareWindow
                            Exit For
                        End If

                    End If ' Ctrl is ctrlParameter

                Next


                If result Then
                    ' The window opens asynchronously. A Nothing from GuiThreadBeginInvoke means
                    ' nothing was posted, and the request returns False.
                    result = Not PWDOInt.GuiThreadBeginInvoke(New AsyncOpenActiveXControlRequestDelegate(AddressOf AsyncOpenActiveXControlRequest), New Object() {systemtag, functionCall}) Is Nothing
                Else
                    'Already open, but not visible. Show it.
                    If Not pwwin Is Nothing Then
                        ' Also posted asynchronously; the return value is ignored, and the request
                        ' still reports False because no new window was opened.
                        Call PWDOInt.GuiThreadBeginInvoke(New AsyncShowWindowDelegate(AddressOf AsyncShowWindow), New Object() {pwwin})
                    End If

                End If


            End If

            TraceCallbackFDTOut("IFdtActiveX->OpenActiveXControlRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Closes the window whose id the DTM passes, normalised to upper case in braces for the window
    ''' collection lookup. Returns True only if the window exists, the close mark is accepted and
    ''' the unload was posted; the unload itself happens later in AsyncCloseActiveXControlRequest.
    ''' </summary>
    Private Function CloseActiveXControlRequest(ByVal invokeid As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.CloseActiveXControlRequest
        Dim result As Boolean = False

        Try

            TraceCallbackFDTIn("IFdtActiveX->CloseActiveXControlRequest", Nothing)

            Dim pwwin As PWID.IPACTwareWindow = Nothing

            invokeid = AddBraces(UCase(invokeid))
            'Close the window with given windowId
            Try
                pwwin = PWPOWindowCol.Item(invokeid)
            Catch
            End Try

            If Not pwwin Is Nothing Then
                ' The id is marked before posting. The unload is posted only when the mark is
                ' accepted, and RemoveUi clears the mark when the window is removed.
                If AddActiveXCloseRequest(invokeid) Then
                    'Beeing called BEFORE actual close
                    If Not PWDOInt.GuiThreadBeginInvoke(New AsyncCloseActiveXControlRequestDelegate(AddressOf AsyncCloseActiveXControlRequest), New Object() {invokeid}) Is Nothing Then
                        result = True
                    End If
                End If
            End If

            TraceCallbackFDTOut("IFdtActiveX->CloseActiveXControlRequest", Nothing)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
#End Region

#Region " FDT - Function called by Windows-Application V1.2"
    '*********************************** FDT ******************************************

    Public Function CloseChannelActiveXControlRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX2.CloseChannelActiveXControlRequest
        ' Same flow as CloseActiveXControlRequest for channel windows: find the window, mark the
        ' close, post the unload, and return True only when all three succeed.
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtActiveX2->CloseChannelActiveXControlRequest", desc)

            Dim pwwin As PWID.IPACTwareWindow = Nothing

            invokeId = UCase(AddBraces(invokeId))
            'Close the window with given windowId
            Try
                pwwin = PWPOWindowCol.Item(AddBraces(invokeId))
            Catch
            End Try

            If Not pwwin Is Nothing AndAlso AddActiveXCloseRequest(invokeId) Then
                If Not PWDOInt.GuiThreadBeginInvoke(New AsyncCloseActiveXControlRequestDelegate(AddressOf AsyncCloseActiveXControlRequest), New Object() {invokeId}) Is Nothing Then
                    result = True
                End If
            End If

            TraceCallbackFDTOut("IFdtActiveX2->CloseChannelActiveXControlRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    'Opens an ActiveX augmented UI for a channel given by its channel path.
    Public Function OpenChannelActiveXControlRequest(ByVal channelPath As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX2.OpenChannelActiveXControlRequest
        Dim result As Boolean = False

        Try

            Dim desc As clsProjectNode = Nothing

            Dim parentsystemtag As String = ""
            Dim tmpsystemtag As String = ""
            Dim channelname As String = ""

            ' Each pass takes the next "//"-separated section out of channelPath, so only the last
            ' section counts; its part before the first "/" is the device tag and the rest is the
            ' channel name. For a last section "DEV1/Channel A", parentsystemtag is "DEV1" and
            ' channelname is "Channel A".
            While channelPath <> ""
                tmpsystemtag = clsStringUtil.NextString(channelPath, "//", "", False)
                parentsystemtag = clsStringUtil.NextString(tmpsystemtag, "/", "", False)
                channelname = tmpsystemtag
            End While

            If Not IsDummyTag(parentsystemtag) Then
                desc = Me.GetProjectNodeBySystemtag(parentsystemtag)
            End If

            TraceCallbackFDTIn("IFdtActiveX2->OpenChannelActiveXControlRequest", desc)

            'Small workaround to avoid opening ActiveX if a function-call was invoked
            'in the same event
            SyncLock m_SuppressActiveXCol.SyncRoot
                ' Suppression is checked on the device tag, not on the channel.
                If CStr(m_SuppressActiveXCol.Item(parentsystemtag, "")) <> "" Then
                    ShowData(PROT_INFO, "Open ActiveX suppressed. (" & functionCall & ")", Me, desc)
                    desc = Nothing
                End If
            End SyncLock

            If Not desc Is Nothing Then

                Dim channel As PWID.IPACTwareProjectNode = Nothing

                Dim devicenode As PWID.IPACTwareProjectNode = desc

                channel = Nothing
                ' The channel is matched by Caption among the device's clsProjectNodeChannel
                ' children; with no match, result stays False and nothing opens.
                For i As Integer = 1 To devicenode.Childs.Count
                    Dim ch As PWID.IPACTwareProjectNode = devicenode.Childs.Item(i)
                    If TypeOf ch Is clsProjectNodeChannel AndAlso ch.Caption = channelname Then
                        channel = ch
                        Exit For
                    End If
                Next

                If Not channel Is Nothing Then
                    'Found the parent and the channel
                    Dim pwwin As PWID.IPACTwareWindow = Nothing

                    'In FDT 1.2, only functionId is relevant

                    Dim xml As New clsXml
                    xml.XmlStream = functionCall
                    Dim FDTNode As XmlElement = xml.DocumentElement

                    Dim functionId As Long

                    'ACHTUNG namespaces!
                    If FDTNode.Name = "FDT" Then
                        FDTNode = xml.GetFirstChildElement(FDTNode)
                        functionId = CLng(Val(xml.GetInformation("func:functionId", FDTNode, "")))
                    Else
                        functionId = CLng(Val(xml.GetInformation("functionId", Nothing, "")))
                    End If

                    'See if there's already a window
                    'Strategy:
                    'Loop over all applications and look for the functionId

                    result = True

                    ' Open channel windows are found through the device's application list,
                    ' comparing only ctrlChannelParameter controls, so a device parameter window
                    ' with the same function id does not block a channel window.
                    Dim col_appdata As clsCollection = desc.DTMWrapper.ApplicationCol

                    For i As Integer = 1 To col_appdata.Count
                        Dim appdata As clsApplicationDataSet = CType(col_appdata.Item(i, Nothing), clsApplicationDataSet)

                        If TypeOf appdata.Ctrl Is ctrlChannelParameter Then

                            Dim parameter As ctrlChannelParameter = CType(appdata.Ctrl, ctrlChannelParameter)

                            If parameter.FuncId = functionId Then
                                'Already open
                                result = False
                                pwwin = parameter.PactwareWindow
                                Exit For
                            End If
                        End If
                    Next

                    If result Then
                        ' The channel's own id, not the device tag, is posted, so
                        ' AsyncOpenActiveXControlRequest opens the window for the channel node.
                        result = Not PWDOInt.GuiThreadBeginInvoke(New AsyncOpenActiveXControlRequestDelegate(AddressOf AsyncOpenActiveXControlRequest), New Object() {CType(channel, PWID.IPACTwareDescriptor).id, functionCall}) Is Nothing
                    Else
                        'Already open, but not visible. Show it.
                        If Not pwwin Is Nothing Then
                            Call PWDOInt.GuiThreadBeginInvoke(New AsyncShowWindowDelegate(AddressOf AsyncShowWindow), New Object() {pwwin})
                        End If
                    End If

                End If

            End If

            TraceCallbackFDTOut("IFdtActiveX2->OpenChannelActiveXControlRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    'Opens a modal ActiveX augmented UI for a given system tag.
    Public Function OpenDialogActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX2.OpenDialogActiveXControlRequest
        Dim result As Boolean = False

        Try

            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemTag) Then
                desc = Me.GetProjectNodeBySystemtag(systemTag)
            End If

            TraceCallbackFDTIn("IFdtActiveX2->OpenDialogActiveXControlRequest", desc)

            'Small workaround to avoid opening ActiveX if a function-call was invoked
            'in the same event
            SyncLock m_SuppressActiveXCol.SyncRoot
                If CStr(m_SuppressActiveXCol.Item(systemTag, "")) <> "" Then
                    ShowData(PROT_INFO, "Open ActiveX suppressed. (" & functionCall & ")", Me, desc)
                    desc = Nothing
                End If
            End SyncLock

            If Not desc Is Nothing Then

                ' On the constructing thread the modal window is shown directly, and the result
                ' reflects whether ShowModalWindow returned a non-empty string. On any other
                ' thread the call is marshalled with GuiThreadInvoke and True is returned without
                ' looking at the window's result.
                If System.Threading.Thread.CurrentThread.ManagedThreadId = m_ManagedThreadId Then
                    'Ui- Thread
                    If PWPOUiKernel.ShowModalWindow(desc, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, functionCall) <> "" Then
                        result = True
                    End If
                Else
                    'Other thread (thread-save method)
                    Call PWDOInt.GuiThreadInvoke(New AsyncShowModalWindowDelegate(AddressOf PWPOUiKernel.ShowModalWindow), New Object() {desc, PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, functionCall})
                    result = True
                End If
            End If

            TraceCallbackFDTOut("IFdtActiveX2->OpenDialogActiveXControlRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    'Opens a modal ActiveX augmented UI for a channel given by its channel path.
    Public Function OpenDialogChannelActiveXControlRequest(ByVal channelPath As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX2.OpenDialogChannelActiveXControlRequest
        Dim result As Boolean = False

        Try

            Dim desc As clsProjectNode = Nothing

            Dim parentsystemtag As String = ""
            Dim tmpsystemtag As String = ""
            Dim channelname As String = ""

            ' Parsed as in OpenChannelActiveXControlRequest: the device tag and the channel name
            ' come from the last "//" section.
            While channelPath <> ""
                tmpsystemtag = clsStringUtil.NextString(channelPath, "//", "", False)
                parentsystemtag = clsStringUtil.NextString(tmpsystemtag, "/", "", False)
                channelname = tmpsystemtag
            End While

            If Not IsDummyTag(parentsystemtag) Then
                desc = Me.GetProjectNodeBySystemtag(parentsystemtag)
            End If

            TraceCallbackFDTIn("IFdtActiveX2->OpenDialogChannelActiveXControlRequest", desc)

            'Small workaround to avoid opening ActiveX if a function-call was invoked
            'in the same event
            SyncLock m_SuppressActiveXCol.SyncRoot
                If CStr(m_SuppressActiveXCol.Item(parentsystemtag, "")) <> "" Then
                    ShowData(PROT_INFO, "Open ActiveX suppressed. (" & functionCall & ")", Me, desc)
                    desc = Nothing
                End If
            End SyncLock

            If Not desc Is Nothing Then

                Dim devicenode As PWID.IPACTwareProjectNode = desc

                Dim channel As PWID.IPACTwareProjectNode = Nothing
                For i As Integer = 1 To devicenode.Childs.Count
                    Dim ch As PWID.IPACTwareProjectNode = devicenode.Childs.Item(i)
                    If TypeOf ch Is clsProjectNodeChannel AndAlso ch.Caption = channelname Then
                        channel = ch
                        Exit For
                    End If
                Next

                If Not channel Is Nothing Then

                    ' The channel descriptor, not the device, is shown modally; the thread rule
                    ' and the result follow OpenDialogActiveXControlRequest.
                    If System.Threading.Thread.CurrentThread.ManagedThreadId = m_ManagedThreadId Then
                        'Ui- Thread
                        If PWPOUiKernel.ShowModalWindow(CType(channel, PWID.IPACTwareDescriptor), PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, functionCall) <> "" Then
                            result = True
                        End If
                    Else
                        'Other thread (thread-save method)
                        Call PWDOInt.GuiThreadInvoke(New AsyncShowModalWindowDelegate(AddressOf PWPOUiKernel.ShowModalWindow), New Object() {CType(channel, PWID.IPACTwareDescriptor), PWID.PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, functionCall})
                        result = True
                    End If
                End If
            End If

            TraceCallbackFDTOut("IFdtActiveX2->OpenDialogChannelActiveXControlRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

#End Region

#Region " FDT - Function called by DTM V1.2 "
    ''' <summary>
    ''' Returns the frame-wide schema path from modGlobalVariables; it does not depend on the
    ''' calling DTM.
    ''' </summary>
    Private Function GetXmlSchemaPath() As String Implements Jigfdt.Fdt100.IFdtContainer.GetXmlSchemaPath
        Dim result As String = ""

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtContainer->GetXmlSchemaPath", desc)

            result = modGlobalVariables.PACTware.XMLSchemaPath

            TraceCallbackFDTOut("IFdtContainer->GetXmlSchemaPath", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' No lock is recorded here. The result only says whether the tag resolves to a device project
    ''' node, so dummy and unknown tags get False.
    ''' </summary>
    Private Function LockDataSet(ByVal systemtag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.LockDataSet
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IFdtContainer->LockDataSet", desc)

            If Not desc Is Nothing Then
                result = True
            End If


            TraceCallbackFDTOut("IFdtContainer->LockDataSet", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only users above the operator role may have a DTM save; the node then decides, and its
    ''' result is returned. A lower role logs an error and returns False, as does a tag without a
    ''' node.
    ''' </summary>
    Private Function SaveRequest(ByVal systemtag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.SaveRequest
        Dim result As Boolean = False
        Try

            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IFdtContainer->SaveRequest", desc)
            If PWBO.UserRole > PWID.PACTwareEnumUserRole.ID_USER_OPERATOR Then
                If Not desc Is Nothing Then
                    result = desc.CallbackIFdtContainer_SaveRequest()
                End If
            Else
                ShowData(PROT_ERROR, "IFdtContainer->SaveRequest not supported with user role less or equal operator", desc, Nothing)
            End If

            TraceCallbackFDTOut("IFdtContainer->SaveRequest", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Mirrors LockDataSet: True for any tag that resolves to a device node, with no state kept.
    ''' </summary>
    Private Function UnlockDataSet(ByVal systemtag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.UnlockDataSet
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IFdtContainer->UnlockDataSet", desc)

            If Not desc Is Nothing Then
                result = True
            End If

            TraceCallbackFDTOut("IFdtContainer->UnlockDataSet", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Answers a DTM's user-message XML, either by showing a message box or by taking the default
    ''' answer, then writes the chosen button into the resultMessage attribute of the FDTUserMessage
    ''' element and returns the whole document. Three cases skip the box: private dialogs disabled
    ''' on the node, a message containing DtmVariable elements, and a stop icon with only an OK
    ''' button. The last is logged as an error instead.
    ''' </summary>
    Private Function UserDialog(ByVal systemtag As String, ByVal userMessage As String) As String Implements Jigfdt.Fdt100.IFdtDialog.UserDialog
        Dim buttonCount As Integer
        Dim defaultButton As Long
        Dim defaultResult As Long
        Dim buttons As Long
        Dim icon As Long
        Dim result As String = ""

        Try
            Dim desc As clsProjectNode = Nothing

            If Not IsDummyTag(systemtag) Then
                desc = Me.GetProjectNodeBySystemtag(systemtag)
            End If

            TraceCallbackFDTIn("IFdtDialog->UserDialog", desc)

            ' Without a resolved node (dummy or unknown tag), dialogs stay enabled.
            Dim dialogsEnabled As Boolean = True
            If Not desc Is Nothing Then
                dialogsEnabled = CType(desc, PWID.IPACTwareProjectNode).PrivateDialogsEnabled
            End If

            Dim xml As New clsXml
            xml.XmlStream = userMessage
            Dim messageNode As XmlElement = xml.GetFirstElement("x:FDT/x:FDTUserMessage", Nothing)

            Dim messageButtons As String = xml.GetInformation("messageButtons", messageNode, "")
            ' buttonCount is needed before the default is chosen because Retry and Cancel sit in
            ' different positions. With buttonsYesNoCancel, a default of buttonCancel becomes
            ' default button 3; with buttonsOkCancel, buttonCount stays 0 and it becomes button 2.
            If messageButtons = "buttonsAbortRetryIgnore" OrElse messageButtons = "buttonsYesNoCancel" Then
                buttonCount = 3
            End If

            'Default button and result if no dialog is shown
            Select Case xml.GetInformation("messageDefault", messageNode, "")
                Case "buttonAbort"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_ABORT
                    defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON1
                Case "buttonRetry"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_RETRY
                    If buttonCount = 3 Then
                        defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2
                    Else
                        defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON1
                    End If
                Case "buttonIgnore"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_IGNORE
                    defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON3
                Case "buttonOk"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_OK
                    defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON1
                Case "buttonCancel"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_CANCEL
                    If buttonCount = 3 Then
                        defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON3
                    Else
                        defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2
                    End If
                Case "buttonYes"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES
                    defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON1
                Case "buttonNo"
                    defaultResult = PWID.PACTwareEnumMessageReturn.ID_MSGRC_NO
                    defaultButton = PWID.PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2
            End Select

            ' When no box is shown, dialogResult takes defaultResult, which stays 0 when
            ' messageDefault is missing or not one of the listed names.
            Dim dialogResult As Long
            If dialogsEnabled Then
                Dim title As String = xml.GetInformation("title", messageNode, "")

                Select Case xml.GetInformation("messageType", messageNode, "")
                    Case "messageExclamation"
                        icon = PWID.PACTwareEnumMessageTypes.ID_MSG_EXCLAMATION
                    Case "messageInformation"
                        icon = PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION
                    Case "messageQuestion"
                        icon = PWID.PACTwareEnumMessageTypes.ID_MSG_QUESTION
                    Case "messageStop"
                        icon = PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL
                End Select

                Dim helpFile As String = xml.GetElementValue("@helpFile", messageNode, "")
                Dim helpContext As Long = CLng(Val(xml.GetElementValue("@helpContext", messageNode, "")))

                buttonCount = 0
                Select Case xml.GetInformation("messageButtons", messageNode, "")
                    Case "buttonsAbortRetryIgnore"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_ABORTRETRYIGNORE
                        buttonCount = 3
                    Case "buttonsOk"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_OKONLY
                        buttonCount = 1
                    Case "buttonsOkCancel"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_OKCANCEL
                        buttonCount = 2
                    Case "buttonsRetryCancel"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_RETRYCANCEL
                        buttonCount = 2
                    Case "buttonsYesNo"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_YESNO
                        buttonCount = 2
                    Case "buttonsYesNoCancel"
                        buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_YESNOCANCEL
                        buttonCount = 3
                End Select

                ' Each TextLine element adds one line ending in CRLF; GetNextElement moves on
                ' through the following elements until none is left.
                Dim textNode As XmlElement = xml.GetFirstElement("x:TextLine", messageNode)
                Dim text As String = ""
                While Not textNode Is Nothing
                    text = text & xml.GetInformation("fdt:string", textNode, "") & vbCrLf
                    textNode = xml.GetNextElement(textNode)
                End While

                ' A message with DtmVariable elements is never shown and gets the default answer.
                Dim noVariables As Boolean = (xml.GetFirstElement("fdt:DtmVariable", messageNode) Is Nothing)
                If noVariables Then
                    Dim owner As PWID.IPACTwareDescriptor
                    If Not desc Is Nothing Then
                        owner = desc
                    Else
                        owner = CType(PWDO, PWID.IPACTwareDescriptor)
                    End If

                    ' Both comparisons must hold, so this branch needs a stop icon and an OK-only
                    ' button set together.
                    If icon = PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL And buttons = PWID.PACTwareEnumMessageTypes.ID_MSG_OKONLY Then
                        'Pure error message: log it instead of showing a dialog
                        dialogResult = defaultResult
                        If Not desc Is Nothing Then
                            PWBOError.Add(desc, text)
                            ShowData(PROT_ERROR, text, desc, Nothing)
                        Else
                            PWBOError.Add(CType(PWDO, PWID.IPACTwareDescriptor), "Tag: " & systemtag & " Error: " & text)
                            ShowData(PROT_ERROR, "Tag: " & systemtag & " Error: " & text, Nothing, Nothing)
                        End If
                    Else
                        ' Buttons, icon and default button are OR-ed into one message-type value,
                        ' as message box flags combine; the owner is the node or, without one, the
                        ' container's descriptor.
                        dialogResult = CInt(PWPOUiKernel.ShowMessageBox(owner, text, title, CType(CInt(buttons Or icon Or defaultButton), PWID.PACTwareEnumMessageTypes)))
                    End If
                Else
                    dialogResult = defaultResult
                End If
            Else
                dialogResult = defaultResult
            End If

            Dim resultAttribute As XmlAttribute = Nothing
            ' An existing resultMessage attribute is overwritten; otherwise one is created and
            ' attached, so the returned XML always carries the answer.
            Dim attributeNode As XmlNode = messageNode.Attributes.GetNamedItem("resultMessage")
            If TypeOf attributeNode Is XmlAttribute Then
                resultAttribute = CType(attributeNode, XmlAttribute)
            End If
            If resultAttribute Is Nothing Then
                resultAttribute = CType(xml.CreateNode(XmlNodeType.Attribute, "resultMessage", ""), XmlAttribute)
                messageNode.Attributes.SetNamedItem(resultAttribute)
            End If

            ' Any value that is not one of the seven listed return codes is written as nobutton.
            Select Case dialogResult
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_ABORT
                    resultAttribute.Value = "buttonAbort"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_RETRY
                    resultAttribute.Value = "buttonRetry"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_IGNORE
                    resultAttribute.Value = "buttonIgnore"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_OK
                    resultAttribute.Value = "buttonOk"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_CANCEL
                    resultAttribute.Value = "buttonCancel"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_YES
                    resultAttribute.Value = "buttonYes"
                Case PWID.PACTwareEnumMessageReturn.ID_MSGRC_NO
                    resultAttribute.Value = "buttonNo"
                Case Else
                    resultAttribute.Value = "nobutton"
            End Select

            ' The whole document is returned, not only the message element. If parsing or the
            ' message element lookup throws, the Catch reports it and the DTM receives "".
            result = xml.OuterXml

            TraceCallbackFDTOut("IFdtDialog->UserDialog", desc)

        Catch ex As Exception
            ShowExeption(ex, "")
        End Try

        Return result
    End Function
#End Region

#Region " Functions called by DTM V1.2 "

#Region " Function FdtTopology "
    ''' <summary>
    ''' Creates a child device for a DTM. The channel path gives the parent device tag and channel
    ''' name, or ROOT. The device-type XML is matched against the catalogue by name, vendor, version
    ''' and date. The parent's supported protocols must share an id with the child's required ones,
    ''' and clsCreateChildHelper then builds the node. Returns the helper's string, or "" when any
    ''' step fails.
    ''' </summary>
    Private Function CreateChild(ByVal deviceType As String, ByVal channelPath As String) As String Implements Jigfdt.Fdt100.IFdtTopology.CreateChild
        Dim result As String = ""
        Dim nCount As Long
        Dim nCount2 As Long
        Dim strChannelPath As String

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->CreateChild", desc)

            Dim strLastComponent As String = ""
            Dim strSection As String = ""
            Dim parentNode As PWID.IPACTwareProjectNode = Nothing
            Dim isRoot As Boolean = False
            Dim catalogueNode As clsCatalogueNode = Nothing
            Dim channelName As String = ""

            ' Only the last "//" section survives: strLastComponent is its part before the first
            ' "/", and channelName is the rest.
            While channelPath <> ""
                strSection = clsStringUtil.NextString(channelPath, "//", "", False)
                strChannelPath = strSection
                strLastComponent = clsStringUtil.NextString(strChannelPath, "/", "", False)
                channelName = strChannelPath
            End While

            If strSection <> "" And strLastComponent <> "" Then
                If strLastComponent = CROOT Then
                    isRoot = True
                Else
                    isRoot = False
                    parentNode = Me.GetProjectNodeBySystemtag(strLastComponent)
                End If
            End If

            'Look for the device type in the catalogue
            Dim found As Boolean = False
            ' Without a resolved parent and without ROOT, found stays False and the method returns
            ' "".
            If Not parentNode Is Nothing Or isRoot Then
                Dim xml As New clsXml
                Dim name As String
                Dim vendor As String
                Dim version As String
                Dim versionDate As String

                With xml
                    .XmlStream = deviceType
                    ' The DTM's device type has an FDT root, while catalogue entries hold the
                    ' DtmDeviceType element at the top, hence the different paths. All four fields
                    ' must be equal, and a field missing on both sides compares as "" on both.
                    name = .GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/name", Nothing, "")
                    vendor = .GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/vendor", Nothing, "")
                    version = .GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/version", Nothing, "")
                    versionDate = .GetInformation("x:FDT/fdt:DtmDeviceType/fdt:VersionInformation/date", Nothing, "")
                End With

                Dim catalogue As PWID.IPACTwareCatalogueNodeCollection = PWBO.Catalogue
                For nCount = 1 To catalogue.Count
                    ' Only clsCatalogueNode entries are compared. catalogueNode keeps the last
                    ' entry examined even without a match, which is why found guards its later
                    ' use.
                    If TypeOf catalogue.Item(nCount) Is clsCatalogueNode Then
                        catalogueNode = CType(catalogue.Item(nCount), clsCatalogueNode)
                        xml.XmlStream = catalogueNode.DeviceTypeXml
                        If name = xml.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/name", Nothing, "") AndAlso vendor = xml.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/vendor", Nothing, "") AndAlso version = xml.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/version", Nothing, "") AndAlso versionDate = xml.GetInformation("fdt:DtmDeviceType/fdt:VersionInformation/date", Nothing, "") Then
                            found = True
                            Exit For
                        End If
                    End If
                Next
            End If

            'Check the protocols
            If found Then
                Dim catNode As PWID.IPACTwareCatalogueNode = catalogueNode
                If isRoot Then
                    ' A child created at the root must require no protocol at all; any required
                    ' protocol makes root creation fail.
                    found = (catNode.RequiredProtocols.Count = 0)
                Else
                    Dim supported As PWID.IPACTwareProtocolCollection = parentNode.CatalogueObject.SupportedProtocols
                    Dim required As PWID.IPACTwareProtocolCollection = catNode.RequiredProtocols
                    found = False
                    ' Stops at the first shared id: a parent supporting protocols with ids A and B
                    ' accepts a child requiring B, but not one requiring only C.
                    For nCount = 1 To supported.Count
                        For nCount2 = 1 To required.Count
                            If supported.Item(nCount).Id = required.Item(nCount2).Id Then
                                found = True
                                Exit For
                            End If
                        Next
                        If found Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If found Then
                Dim parentTag As String = ""
                Dim createAllowed As Boolean = True
                If Not parentNode Is Nothing Then
                    ' A device parent is replaced by its child whose Caption equals the channel
                    ' name; without such a child nothing is created. A parent with an empty id
                    ' also blocks creation.
                    If TypeOf parentNode Is clsProjectNode Then
                        'Get the channel
                        createAllowed = False
                        For nCount = 1 To parentNode.Childs.Count
                            If parentNode.Childs.Item(nCount).Caption = channelName Then
                                parentNode = parentNode.Childs.Item(nCount)
                                createAllowed = True
                                Exit For
                            End If
                        Next
                    End If
                    If createAllowed Then
                        parentTag = CType(parentNode, PWID.IPACTwareDescriptor).id
                        If parentTag = "" Then
                            createAllowed = False
                        End If
                    End If
                End If

                If createAllowed Then
                    ' At ROOT, parentNode is Nothing and is passed to the helper as is. The helper
                    ' is disposed through clsBase right after use.
                    Dim helper As New clsCreateChildHelper
                    result = helper.CreateChild(parentNode, catalogueNode)
                    CType(helper, clsBase).Dispose()
                    helper = Nothing
                Else
                    result = ""
                End If
            End If

            TraceCallbackFDTOut("IFdtTopology->CreateChild", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes the node for the given tag from the project; channelPath plays no part. Dummy and
    ''' unknown tags return False; otherwise the project's result is returned.
    ''' </summary>
    Private Function DeleteChild(ByVal systemtag As String, ByVal channelPath As String) As Boolean Implements Jigfdt.Fdt100.IFdtTopology.DeleteChild
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->DeleteChild", desc)

            If Not IsDummyTag(systemtag) Then

                Dim mdesc As PWID.IPACTwareProjectNode = Me.GetProjectNodeBySystemtag(systemtag)

                If Not mdesc Is Nothing Then
                    'Remove tag
                    result = PWBO.Project.RemoveProjectNode(systemtag, clsGuid.GetGuid())
                End If
            End If

            TraceCallbackFDTOut("IFdtTopology->DeleteChild", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists the systemtags below a channel path as XML built from two templates. The systemtag
    ''' argument is only checked for being a dummy; the node to list comes from the path. ROOT lists
    ''' every project node without parents. A device tag with a channel name lists that channel's
    ''' children plus new nodes whose first parent is the channel. Tags in m_DeletedNodes are left
    ''' out, and a dummy or unresolved tag yields the template with no tags.
    ''' </summary>
    Private Function GetChildNodes(ByVal systemtag As String, ByVal channelPath As String) As String Implements Jigfdt.Fdt100.IFdtTopology.GetChildNodes
        ' Static locals in an instance method are kept per instance, so each container loads the
        ' templates on first use and keeps them afterwards.
        Static s_ChildNodesTemplate As String
        Static s_SystemTagTemplate As String
        Dim result As String = ""
        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->GetChildNodes", desc)

            Dim strTmp As String = ""

            If s_ChildNodesTemplate = "" Then
                s_ChildNodesTemplate = LoadXmlFile("PWChildNodes.xml", False, True)
            End If
            If s_SystemTagTemplate = "" Then
                s_SystemTagTemplate = LoadXmlFile("PWSystemTag.xml", False, True)
            End If

            Dim col_child As New clsCollection

            If Not IsDummyTag(systemtag) Then

                Dim strSection As String = ""
                Dim strLastComponent As String = ""

                Dim dtmChannel As Jigfdt.Fdt100.IDtmChannel = Nothing

                ' Only the last "//" section is kept. Its part before the first "/" selects the
                ' node, and the full section later goes to GetChannelName.
                While channelPath <> ""
                    strSection = clsStringUtil.NextString(channelPath, "//", "", False)
                    Dim strChannelPath As String = strSection
                    strLastComponent = clsStringUtil.NextString(strChannelPath, "/", "", False)
                End While

                If strSection <> "" And strLastComponent <> "" Then


                    If strLastComponent = CROOT Then
                        'Get root-objects

                        Dim nodes As PWID.IPACTwareProjectNodeCollection = PWBO.Project.Collection
                        Dim desc_child As PWID.IPACTwareProjectNode
                        For Count_tag As Integer = 1 To nodes.Count
                            desc_child = nodes.Item(Count_tag)
                            If desc_child.Parents.Count = 0 Then
                                'Root
                                col_child.Add(CType(desc_child, PWID.IPACTwareDescriptor).id, Nothing, Nothing, Nothing)
                            End If
                        Next
                    Else
                        Dim project_node As PWID.IPACTwareProjectNode = Me.GetProjectNodeBySystemtag(strLastComponent)


                        If Not project_node Is Nothing Then

                            Dim newcreatedchilds As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.IPACTwareProjectNode) = PWDOInt.NewCreatedNodeList

                            If Not TypeOf project_node Is clsProjectNode Then
                                'Get childnodes

                                If TypeOf project_node Is clsProjectNodeChannel Then
                                    ' Newly created nodes may not appear in Childs yet, so they
                                    ' are taken from PWDOInt.NewCreatedNodeList when it reports
                                    ' any, matched on their first parent by reference.
                                    If PWDOInt.NewNodeChildsAvailable Then
                                        For Each projnode As PWID.IPACTwareProjectNode In newcreatedchilds
                                            If projnode.Parents.Count > 0 AndAlso projnode.Parents.Item(1) Is project_node Then
                                                col_child.Add(CType(projnode, PWID.IPACTwareDescriptor).id, Nothing, Nothing, Nothing)
                                            End If
                                        Next
                                    End If
                                End If

                                Dim childs As PWID.IPACTwareProjectNodeCollection = project_node.Childs
                                For child_count As Integer = 1 To childs.Count
                                    project_node = childs.Item(child_count)
                                    col_child.Add(CType(project_node, PWID.IPACTwareDescriptor).id, Nothing, Nothing, Nothing)
                                Next
                            Else

                                ' A device counts as having children when it has channels or when
                                ' a new node's first parent is the device itself; otherwise
                                ' nothing is listed.
                                Dim ChildsAvailable As Boolean = (project_node.Childs.Count > 0)

                                If PWDOInt.NewNodeChildsAvailable And Not ChildsAvailable Then
                                    For Each projnode As PWID.IPACTwareProjectNode In newcreatedchilds
                                        If projnode.Parents.Count > 0 AndAlso projnode.Parents.Item(1) Is project_node Then
                                            ChildsAvailable = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                If ChildsAvailable Then

                                    'Get devicetypes
                                    Dim strChannel As String = GetChannelName(strSection)

                                    ' An empty channel name lists nothing.
                                    If strChannel <> "" Then

                                        For count_node As Integer = 1 To project_node.Childs.Count
                                            Dim node As PWID.IPACTwareProjectNode = project_node.Childs.Item(count_node)
                                            If node.Caption = strChannel Then

                                                If PWDOInt.NewNodeChildsAvailable Then
                                                    For Each projnode As PWID.IPACTwareProjectNode In newcreatedchilds
                                                        If projnode.Parents.Count > 0 AndAlso projnode.Parents.Item(1) Is node Then
                                                            col_child.Add(CType(projnode, PWID.IPACTwareDescriptor).id, Nothing, Nothing, Nothing)
                                                        End If

                                                    Next
                                                End If

                                                For nCount As Long = 1 To node.Childs.Count
                                                    col_child.Add(CType(node.Childs.Item(nCount), PWID.IPACTwareDescriptor).id, Nothing, Nothing, Nothing)
                                                Next
                                            End If

                                        Next

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'Skip tags of deleted nodes
            For Count As Integer = 1 To col_child.Count
                ' Each collected tag is checked against m_DeletedNodes and left out while its node
                ' is being deleted. The rest are each put into the system-tag template and
                ' concatenated into the $(SYSTEMTAGS) slot.
                If Me.m_DeletedNodes.Item(col_child.Item(Count, Nothing), Nothing) Is Nothing Then
                    strTmp += clsStringUtil.ResolveString(s_SystemTagTemplate, "$(SYSTEMTAG)", CStr(col_child.Item(Count, Nothing)))
                End If
            Next

            result = clsStringUtil.ResolveString(s_ChildNodesTemplate, "$(SYSTEMTAGS)", strTmp)

            TraceCallbackFDTOut("IFdtTopology->GetChildNodes", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the DTM of a device node through the node's own callback; dummy and unknown tags
    ''' give Nothing.
    ''' </summary>
    Private Function GetDtmForSystemTag(ByVal systemtag As String) As Jigfdt.Fdt100.IDtm Implements Jigfdt.Fdt100.IFdtTopology.GetDtmForSystemTag
        Dim result As Jigfdt.Fdt100.IDtm = Nothing

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->GetDtmForSystemTag", desc)


            If Not IsDummyTag(systemtag) Then
                Dim projectNode As clsProjectNode = Me.GetProjectNodeBySystemtag(systemtag)
                If Not projectNode Is Nothing Then
                    result = projectNode.CallbackIFdtTopology_GetDtmForSystemTag()
                End If
            End If

            TraceCallbackFDTOut("IFdtTopology->GetDtmForSystemTag", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Collects the DtmInfo element of every catalogue entry that has DTM information and returns
    ''' them inside the DTM-info-list template. With no such entry, the empty document loaded in the
    ''' constructor is returned.
    ''' </summary>
    Private Function GetDtmInfoList() As String Implements Jigfdt.Fdt100.IFdtTopology.GetDtmInfoList
        Static s_DtmInfoListTemplate As String
        Dim result As String = ""
        Try

            Dim tmpdesc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->GetDtmInfoList", tmpdesc)

            result = Me.m_EmptyXml

            If s_DtmInfoListTemplate = "" Then
                s_DtmInfoListTemplate = LoadXmlFile("PWDTMInfoList.xml", False, True)
            End If

            Dim xml As clsXml = New clsXml
            Dim dtminfo As String = ""

            Dim catalogue As PWID.IPACTwareCatalogueNodeCollection = PWBO.Catalogue
            For ncount As Long = 1 To catalogue.Count
                If TypeOf catalogue.Item(ncount) Is clsCatalogueNode Then
                    Dim catitem As clsCatalogueNode = CType(catalogue.Item(ncount), clsCatalogueNode)
                    If catitem.FullDTMInformation <> "" Then
                        xml.XmlStream = catitem.FullDTMInformation
                        Dim dtmnode As XmlElement = xml.GetFirstElement("x:FDT/x:DtmInfo", Nothing)
                        If Not dtmnode Is Nothing Then
                            ' The DtmInfo element and its FDTVersion and DtmDeviceTypes children
                            ' get the dtmInfo prefix before serialising, so they appear under that
                            ' prefix in the list; other children keep their names.
                            dtmnode.Prefix = "dtmInfo"
                            Dim chlditm As XmlElement = xml.GetFirstChildElement(dtmnode)
                            While Not chlditm Is Nothing
                                Select Case chlditm.Name
                                    Case "FDTVersion", "DtmDeviceTypes"
                                        chlditm.Prefix = "dtmInfo"
                                End Select
                                chlditm = xml.GetNextElement(chlditm)
                            End While
                            dtminfo &= dtmnode.OuterXml
                        End If
                    End If
                End If
            Next

            If dtminfo <> "" Then
                Using memstream As New System.IO.MemoryStream
                    ' A Nothing encoding makes XmlTextWriter write UTF-8, which matches the UTF8
                    ' decode below; Formatting.None adds no whitespace.
                    Using XMLWriter As New System.Xml.XmlTextWriter(memstream, Nothing)
                        XMLWriter.Formatting = System.Xml.Formatting.None
                        ' The joined fragments are substituted into the template and parsed again,
                        ' so the list is written out as one document.
                        xml.XmlStream = clsStringUtil.ResolveString(s_DtmInfoListTemplate, "$(DTMINFO)", dtminfo)
                        xml.Save(XMLWriter)

                        result = System.Text.Encoding.UTF8.GetString(memstream.ToArray)
                    End Using
                End Using
            End If

            TraceCallbackFDTOut("IFdtTopology->GetDtmInfoList", tmpdesc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reports one primary parent, the device above the node. A channel parent is replaced by the
    ''' channel's own first parent, and a channel without parents gives none. Without a parent, the
    ''' fixed empty list document is returned.
    ''' </summary>
    Private Function GetParentNodes(ByVal systemtag As String) As String Implements Jigfdt.Fdt100.IFdtTopology.GetParentNodes
        Static s_ParentNodesTemplate As String
        Static s_PrimaryParentTemplate As String
        Dim result As String = ""

        Try
            Dim strSection As String
            Dim parentproject As PWID.IPACTwareProjectNode
            Dim tmpdesc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->GetParentNodes", tmpdesc)

            strSection = ""

            'Templates
            If s_ParentNodesTemplate = "" Then
                s_ParentNodesTemplate = LoadXmlFile("PWParentNodes.xml", False, True)
            End If
            If s_PrimaryParentTemplate = "" Then
                s_PrimaryParentTemplate = LoadXmlFile("PWPrimaryParent.xml", False, True)
            End If

            If Not IsDummyTag(systemtag) Then
                Dim desc As PWID.IPACTwareProjectNode = Me.GetProjectNodeBySystemtag(systemtag)

                If Not desc Is Nothing AndAlso Not desc Is Nothing AndAlso desc.Parents.Count > 0 Then
                    parentproject = desc.Parents.Item(1)
                    If TypeOf parentproject Is clsProjectNodeChannel Then
                        If parentproject.Parents.Count > 0 Then
                            parentproject = parentproject.Parents.Item(1)
                        Else
                            parentproject = Nothing
                        End If
                    End If
                    If Not parentproject Is Nothing Then
                        strSection = CType(parentproject, PWID.IPACTwareDescriptor).id
                    End If
                End If
            End If

            If strSection <> "" Then
                strSection = clsStringUtil.ResolveString(s_PrimaryParentTemplate, "$(SYSTEMTAG)", strSection)
                result = clsStringUtil.ResolveString(s_ParentNodesTemplate, "$(PRIMARYPARENT)", strSection)
            Else
                result = "<?xml version=""1.0""?><FDT xmlns=""x-schema:DTMSystemTagListSchema.xml""/>"
            End If

            TraceCallbackFDTOut("IFdtTopology->GetParentNodes", tmpdesc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Moves a node under the channel named by the destination path. ROOT, an empty or unparsable
    ''' path, and an unknown parent tag all leave the new parent tag as "", which means the project
    ''' root. A device tag is replaced by its child whose Caption matches the channel part; if none
    ''' matches, the device itself becomes the new parent.
    ''' </summary>
    Private Function MoveChild(ByVal systemtag As String, ByVal destinationchannelPath As String) As Boolean Implements Jigfdt.Fdt100.IFdtTopology.MoveChild
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->MoveChild", desc)

            If Not IsDummyTag(systemtag) Then
                Dim strLastComponent As String = ""
                Dim strSection As String = ""
                Dim desc_new As PWID.IPACTwareProjectNode = Nothing
                Dim strChannelPath As String = ""
                Dim newparenttag As String

                Dim desc_old As PWID.IPACTwareProjectNode = Me.GetProjectNodeBySystemtag(systemtag)

                If Not desc_old Is Nothing Then
                    'Get ObjectId of parent object
                    While destinationchannelPath <> ""
                        strSection = clsStringUtil.NextString(destinationchannelPath, "//", "", False)
                        strChannelPath = strSection
                        strLastComponent = clsStringUtil.NextString(strChannelPath, "/", "", False)
                    End While

                    If strSection <> "" And strLastComponent <> "" Then
                        If strLastComponent = CROOT Then
                            'Move to project root
                            desc_new = Nothing
                        Else
                            'Get parent
                            desc_new = Me.GetProjectNodeBySystemtag(strLastComponent)
                            If TypeOf desc_new Is clsProjectNode Then
                                Dim child As PWID.IPACTwareProjectNodeCollection = desc_new.Childs
                                For ncount As Integer = 1 To child.Count
                                    Dim mdesc As PWID.IPACTwareProjectNode = child.Item(ncount)
                                    If mdesc.Caption = strChannelPath Then
                                        desc_new = mdesc
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If Not desc_new Is Nothing Then
                        newparenttag = CType(desc_new, PWID.IPACTwareDescriptor).id
                    Else
                        newparenttag = ""
                    End If
                    ' The project performs the move and decides the result; this method only
                    ' resolves the two ids.
                    result = PWBO.Project.MoveProjectNode(CType(desc_old, PWID.IPACTwareDescriptor).id, newparenttag)
                End If
            End If

            TraceCallbackFDTOut("IFdtTopology->MoveChild", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Asks the node to release its DTM and reports True even for dummy or unknown tags; only an
    ''' exception gives False.
    ''' </summary>
    Private Function ReleaseDtmForSystemTag(ByVal systemtag As String) As Boolean Implements Jigfdt.Fdt100.IFdtTopology.ReleaseDtmForSystemTag
        Dim result As Boolean = False

        Try
            Dim desc As clsProjectNode = Nothing

            TraceCallbackFDTIn("IFdtTopology->ReleaseDtmForSystemTag", desc)


            'Just call the node!
            If Not IsDummyTag(systemtag) Then
                Dim mdesc As clsProjectNode = Me.GetProjectNodeBySystemtag(systemtag)

                If Not mdesc Is Nothing Then
                    mdesc.CallbackIFdtTopology_ReleaseDtmForSystemTag()
                End If
            End If

            result = True

            TraceCallbackFDTOut("IFdtTopology->ReleaseDtmForSystemTag", desc)

        Catch exc As Exception
            ShowExeption(exc, "")
        End Try

        Return result
    End Function

#End Region

#End Region


End Class
