Option Explicit On
Imports PWID
Imports PWUtil4

''' <summary>
''' Kernel object that implements the kernel, log, error handler, action, load-action, diagnosis and
''' device/catalogue event interfaces in one instance. Its constructor publishes it through the
''' globals PWBO, PWBO3, PWBOLog, PWBOError, PWBOInt, PWBOAction and PWBOPriv, and its own methods
''' call back through them. Clients register sinks in collections keyed by descriptor id. Every
''' notification loop walks a clone of a collection. Initialise must run after construction to load
''' the database, user authentication, device objects and catalogue. Terminate and Dispose release
''' them again.
''' </summary>
Public Class clsPWBO
    Inherits clsPWBase

    Implements IPACTwareKernel
    Implements IPACTwareKernel3
    Implements IPACTwareKernelInt
    Implements IPACTwareErrorHandler
    Implements IPACTwareLog
    Implements IPACTwareLog3
    Implements IPACTwareCatalogueNodeEvents
    Implements IPACTwareControlInformation
    Implements IPACTwareLoadAction
    Implements IPACTwareAction
    Implements IPACTwareDeviceEvents
    Implements IPACTwareUIKernelEvents3
    Implements IPACTwareDiagnosis, IPACTwareDiagnosis2

#Region "Constants and Member Variables"

    ''' <summary>
    ''' Passed as the second argument to the clsLanguage constructor in Initialise.
    ''' </summary>
    Private Const LANGDESFILE As String = "PWBOLNG"

    ''' <summary>
    ''' Entry stores keyed by descriptor id. Clear and IPACTwareErrorHandler_Clear replace them with
    ''' new empty collections rather than emptying them, and LogCount and ErrorCount report their
    ''' size.
    ''' </summary>
    Private m_LogCol As Collection
    Private m_ErrorCol As Collection
    ''' <summary>
    ''' Sink registries keyed by each sink's descriptor id, so a second registration with the same
    ''' id fails in Add and is reported through ShowData. The plain and 3 variants are separate: a
    ''' sink registered only in m_LogCallbackCol3 receives OnLogActive but no log entries and does
    ''' not count toward LogActive.
    ''' </summary>
    Private m_LogCallbackCol As clsCollection
    Private m_LogCallbackCol3 As clsCollection
    Private m_ErrorCallbackCol As clsCollection
    Private m_KernelCallbackCol As clsCollection
    Private m_KernelCallbackCol3 As clsCollection
    ''' <summary>
    ''' Action sinks. The loops also test each entry for IPACTwareActionEvents2 and
    ''' IPACTwareTransactionEvents, so a single registration here delivers before-, after- and
    ''' transaction notifications.
    ''' </summary>
    Private m_CallbackCol As clsCollection
    Private m_SelectedClipboardNode As IPACTwareProjectNode
    Private m_SelectedProjectNode As IPACTwareProjectNode
    Private m_SelectedPlantNode As IPACTwarePlantNode3
    ''' <summary>
    ''' While True, SelectedProjectNode still stores the new node but sends no OnSelectProjectNode.
    ''' OpenProject and OpenTemplate set it around a project load, and OnStartAsyncAction or the
    ''' failure paths clear it.
    ''' </summary>
    Private m_SelectedProjectNodeBlocked As Boolean
    Private m_SelectedCatalogueNode As IPACTwareCatalogueNode
    Private m_Clipboard As IPACTwareProject
    Private m_Project As IPACTwareProject
    Private m_Plant As IPACTwarePlant3
    Private m_Name As String
    ''' <summary>
    ''' Role returned by PWUA.Login in Initialise, which UserRole returns. PrepareUnloadProject
    ''' reads PWUA.UserRole directly instead.
    ''' </summary>
    Private m_UserRole As PACTwareEnumUserRole
    ''' <summary>
    ''' m_DOCol is assigned the same clsDOCollection instance in the constructor and is the
    ''' interface view that DeviceObjects returns.
    ''' </summary>
    Private m_DOIntCol As clsDOCollection
    Private m_DOCol As IPACTwareDeviceCollection
    ''' <summary>
    ''' The CatalogueInt setter assigns both of these, so the typed view and the interface view
    ''' returned by Catalogue always refer to the same collection.
    ''' </summary>
    Private m_CatalogueInt As clsCatalogueNodeCollection
    Private m_Catalogue As IPACTwareCatalogueNodeCollection
    ''' <summary>
    ''' Set by OnChange when a catalogue node reports a change. Terminate saves the catalogue only
    ''' while it is True, and a completed scan or SaveDeviceCatalogue resets it.
    ''' </summary>
    Private m_CatalogueChanged As Boolean

    ''' <summary>
    ''' 1-based cursor into PWBOInt.DeviceObjects during a catalogue scan. It is 0 before the first
    ''' device and Count+1 once every device has been asked. m_AktDO is the device being asked, and
    ''' m_CatalogueScan collects the nodes returned so far.
    ''' </summary>
    Private m_DoColPos As Long
    Private m_AktDO As IPACTwareDevice
    Private m_CatalogueScan As clsCatalogueNodeCollection

    ''' <summary>
    ''' Providers handed to StartAsyncAction for a project load. m_LoadActionReference holds the
    ''' transaction id used as that action's reference, which is how OnStartAsyncAction recognises
    ''' the completion of its own load.
    ''' </summary>
    Private m_LoadActionCallbackCol As clsAsyncActionProviderCollection
    Private m_LoadActionReference As String

    ''' <summary>
    ''' Answer from the save dialog, written through AskChangedState. 0 cancels, 1 continues without
    ''' saving, and 2 saves first (see PrepareUnloadProject).
    ''' </summary>
    Private m_AskChangeState As Integer

    ''' <summary>
    ''' Created on the first completed scan and reused by later scans.
    ''' </summary>
    Private m_CatStateRestore As clsCatalogueStateRestore = Nothing

    ''' <summary>
    ''' Does the diagnosis work. The kernel forwards its calls and re-raises its events with itself
    ''' as sender. The handlers are attached with AddHandler in Initialise and removed in Dispose.
    ''' </summary>
    Private WithEvents m_DiagnosisScanManager As IPACTwareDiagnosis
    Private m_DiagnosisData As IPACTwareDiagnosisData
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Creates a new GUID as the transaction id and sends OnTransactionStart to each action sink
    ''' that also implements IPACTwareTransactionEvents. Returns an empty string when there is no
    ''' callback collection. The caller must pass the returned id to DoTransactionEnd. OpenProject
    ''' and OpenTemplate keep the id as the async load reference, so for a successful load the end
    ''' is sent later from OnStartAsyncAction.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim obj As Object
        Dim lngCounter As Integer
        Dim sTransactionId As String = ""

        If Not (m_CallbackCol Is Nothing) Then
            sTransactionId = clsGuid.GetGuid
            ' Iterating a clone means a sink that registers or unregisters during its callback
            ' does not shift the indices of the running loop. The same pattern is used for every
            ' notification in this class.
            Dim callbackColClone As clsCollection = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To callbackColClone.Count
                obj = callbackColClone.Item(lngCounter)
                If TypeOf obj Is PWID.IPACTwareTransactionEvents Then
                    CType(obj, PWID.IPACTwareTransactionEvents).OnTransactionStart(sTransactionId)
                End If
            Next
        End If
        Return sTransactionId
    End Function

    ''' <summary>
    ''' Counterpart of DoTransactionStart, sent to the same kind of sinks with the id they received
    ''' at the start. The callers in this class pass True for success.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim obj As Object
        Dim lngCounter As Integer

        If Not (m_CallbackCol Is Nothing) Then
            Dim callbackColClone As clsCollection = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To callbackColClone.Count
                obj = callbackColClone.Item(lngCounter)
                If TypeOf obj Is PWID.IPACTwareTransactionEvents Then
                    CType(obj, PWID.IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                End If
            Next
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Setting also assigns m_Catalogue, so Catalogue and CatalogueInt never disagree.
    ''' ReadNextDeviceCatalogue installs a finished scan through this setter.
    ''' </summary>
    Friend Property CatalogueInt() As clsCatalogueNodeCollection
        Set(ByVal Value As clsCatalogueNodeCollection)
            m_Catalogue = Value
            m_CatalogueInt = Value
        End Set
        Get
            CatalogueInt = m_CatalogueInt
        End Get
    End Property

    Friend Property CatalogueChanged() As Boolean
        Set(ByVal Value As Boolean)
            m_CatalogueChanged = Value
        End Set
        Get
            CatalogueChanged = m_CatalogueChanged
        End Get
    End Property

    ''' <summary>
    ''' Acts only when the value actually changes. Unblocking first checks that the node selected in
    ''' the meantime is still a direct item of PWBO.Project.Collection and clears the selection if
    ''' it is not. It then sends each kernel sink one OnSelectProjectNode with the resulting node,
    ''' possibly Nothing, in place of the notifications held back while blocked.
    ''' </summary>
    Friend WriteOnly Property BlockSelectedProjectNode() As Boolean
        Set(ByVal Value As Boolean)
            If m_SelectedProjectNodeBlocked <> Value Then
                m_SelectedProjectNodeBlocked = Value
                If Not Value Then
                    Dim lngCounter As Integer
                    Dim kernelCallback As PWID.IPACTwareKernelEvents
                    With PWBO.Project.Collection
                        For lngCounter = 1 To .Count
                            If .Item(lngCounter) Is m_SelectedProjectNode Then
                                Exit For
                            End If
                        Next
                        ' lngCounter exceeds Count only when no item matched. For example, with 3
                        ' items and no match the loop ends with lngCounter = 4, so the selection
                        ' is reset to Nothing.
                        If (lngCounter > .Count) Then m_SelectedProjectNode = Nothing
                    End With
                    Dim kernelCallbackColClone As clsCollection = CType(m_KernelCallbackCol.Clone, clsCollection)
                    For lngCounter = 1 To kernelCallbackColClone.Count
                        kernelCallback = CType(kernelCallbackColClone.Item(lngCounter), PWID.IPACTwareKernelEvents)
                        ' A Nothing entry ends the loop, so sinks after it in the clone are not
                        ' notified. Several loops below use the same rule.
                        If (kernelCallback Is Nothing) Then Exit For
                        kernelCallback.OnSelectProjectNode(m_SelectedProjectNode)
                    Next
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written by the save dialog that PrepareUnloadProject shows modally. The value is read right
    ''' after ShowModalWindow returns, so it must be set before the dialog closes.
    ''' </summary>
    Friend WriteOnly Property AskChangedState() As Integer
        Set(ByVal Value As Integer)
            m_AskChangeState = Value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether the current project may be replaced, returning True to proceed. Roles below
    ''' operator pass without any check. Otherwise each window whose source is a project node is
    ''' unloaded, and one refusal shows message 217 and stops. After that the project nodes are
    ''' disconnected and the change flag is refreshed. Only when the mode is ID_SAVE_ASK and the
    ''' project or plant has changes does the save dialog appear, and its answer in m_AskChangeState
    ''' decides the result.
    ''' </summary>
    Private Function PrepareUnloadProject(ByVal mode As PACTwareEnumSaveMode) As Boolean
        Dim lngCounter As Long
        Dim tmpWin As PWID.IPACTwareWindow
        Dim sName As String

        PrepareUnloadProject = False
        If PWUA.UserRole >= PWID.PACTwareEnumUserRole.ID_USER_OPERATOR Then
            PrepareUnloadProject = True

            ' Counting down keeps the remaining indices valid should an unload take the window out
            ' of the collection.
            For lngCounter = PWPOWindowCol.Count To 1 Step -1
                tmpWin = PWPOWindowCol.Item(lngCounter)
                If Not (tmpWin Is Nothing) Then
                    If TypeOf tmpWin.Source Is PWID.IPACTwareProjectNode Then
                        If Not tmpWin.Unload Then
                            ShowMessage(217, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, tmpWin.Caption)
                            PrepareUnloadProject = False
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Runs only if every window unloaded, and its result becomes the method's result.
            If PrepareUnloadProject Then PrepareUnloadProject = PWBO.Project.DisconnectNode("")

            If PrepareUnloadProject Then
                'ÄNDERUNGSTATUS SETZTEN UND KYPARAMETER ÜBERPRÜFEN
                CType(PWBO.Project, clsProject).TriggerChange()

                ' TriggerChange runs first so that Changed is current when tested here. Any mode
                ' other than ID_SAVE_ASK, or a project without changes, proceeds without asking.
                If ((PWBO.Project.Changed) Or (PWBO3.Plant.Changed)) And (mode = PACTwareEnumSaveMode.ID_SAVE_ASK) Then
                    ' Reset to 0 so that closing the dialog without an answer counts as cancel.
                    m_AskChangeState = 0
                    PWPOUiKernel.ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, PACTWareConstants.SAVEDIALOG)
                    Select Case m_AskChangeState
                        'Abbrechen
                        Case 0
                            PrepareUnloadProject = False
                        Case 1
                            PrepareUnloadProject = True
                        Case 2
                            ' An operator saves with an empty name, and any higher role saves
                            ' under the current project name.
                            If PWUA.UserRole = PACTwareEnumUserRole.ID_USER_OPERATOR Then
                                sName = ""
                            Else
                                sName = PWBO.Project.Name
                            End If
                            ' The save result becomes the answer, so a failed save keeps the
                            ' current project loaded.
                            PrepareUnloadProject = CType(Me, IPACTwareAction).SaveProject(sName)
                    End Select
                End If
            End If
        Else
            PrepareUnloadProject = True
        End If
    End Function


    ''' <summary>
    ''' One step of the asynchronous catalogue scan. ScanDeviceCatalogue enters it once with no
    ''' nodes, and OnGetCatalogueNodes enters it again each time a device delivers its nodes. Each
    ''' call advances m_DoColPos, detaches from the previous device and adds the delivered nodes,
    ''' subscribing to their events. It then either asks the next device or, after the last one or
    ''' on cancel, installs the collected nodes as the catalogue, notifies the action sinks and
    ''' saves.
    ''' </summary>
    Private Sub ReadNextDeviceCatalogue(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal cancel As Boolean)
        Dim callback As IPACTwareActionEvents
        Dim lngCounter As Long
        Dim catalogueNode As IPACTwareCatalogueNode
        Dim strLocalModificationFlag As String
        Dim processingcallbacks As clsCollection

        Try
            TraceIn()
            m_DoColPos = m_DoColPos + 1
            ' Detaching the previous device stops it from calling back into this kernel once its
            ' answer has been taken.
            If Not (m_AktDO Is Nothing) Then m_AktDO.RemoveEventSink(Me)
            m_AktDO = Nothing

            If Not (nodes Is Nothing) Then
                For lngCounter = 1 To nodes.Count
                    catalogueNode = nodes.Item(lngCounter)
                    catalogueNode.AddEventSink(Me)
                    m_CatalogueScan.Add(catalogueNode)
                Next
            End If

            ' Example with 2 devices: the first call moves to position 1 and asks device 1, its
            ' answer moves to 2 and asks device 2, and that answer moves to 3, which is greater
            ' than 2, so the scan finishes here.
            If (m_DoColPos > PWBOInt.DeviceObjects.Count) Or (cancel) Then
                ' UpdateStateListe is given the old catalogue and UpdateDeviceCatalogue the newly
                ' scanned one, so both must run before CatalogueInt is replaced on the next step.
                If (m_CatStateRestore Is Nothing) Then m_CatStateRestore = New clsCatalogueStateRestore
                m_CatStateRestore.UpdateStateListe(PWBOPriv.CatalogueInt)
                m_CatStateRestore.UpdateDeviceCatalogue(m_CatalogueScan)

                PWBOPriv.CatalogueInt = m_CatalogueScan

                ' OnScanDeviceCatalgue(True) goes out after the new catalogue is installed but
                ' before it is saved to disk.
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    callback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (callback Is Nothing) Then Exit For
                    callback.OnScanDeviceCatalgue(True)
                Next

                ' Copies the registry ModificationFlag into this installation's
                ' CatalogueAdministration key as FdtModificationFlag. Initialise compares the two
                ' on the next start to decide whether a rescan is needed. An empty flag is not
                ' copied.
                strLocalModificationFlag = CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine,
                    "SOFTWARE\FDT\DTMCatalogUpdates", "", "ModificationFlag", ""))
                If (strLocalModificationFlag <> "") Then
                    clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine,
                        PACTware.LocalMachineRegistryPath, "CatalogueAdministration", "FdtModificationFlag", strLocalModificationFlag)
                End If



                ' Saving the scanned catalogue makes the pending-change flag obsolete, so it is
                ' reset afterwards.
                m_CatalogueScan.SaveCatalogue()
                PWBOPriv.CatalogueChanged = False
            Else
                m_AktDO = PWBOInt.DeviceObjects.Item(m_DoColPos)
                ' Subscribing before asking ensures that the device's OnGetCatalogueNodes answer
                ' reaches this kernel.
                m_AktDO.AddEventSink(Me)

                ' A False result means no answer will arrive, so the next device is taken at once
                ' by a recursive call. Consecutive devices that return False deepen the recursion
                ' by one level each.
                If Not (m_AktDO.GetCatalogueNodes) Then ReadNextDeviceCatalogue(Nothing, False)
            End If
            TraceOut()
        Catch ex As System.Exception
            ' Exceptions are reported and swallowed, so neither caller, ScanDeviceCatalogue nor
            ' OnGetCatalogueNodes, sees them.
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers an action sink under its descriptor id. The sink must also implement
    ''' IPACTwareDescriptor, otherwise the cast throws, the exception is reported and the result
    ''' stays False. A second sink with the same id also returns False and writes a PROT_ERROR line.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareActionEvents) As Boolean Implements PWID.IPACTwareAction.AddEventSink
        Dim key As PWID.IPACTwareDescriptor

        AddEventSink = False
        Try
            TraceIn()
            If Not (m_CallbackCol Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                AddEventSink = m_CallbackCol.Add(sink, key.id)
                If Not AddEventSink Then

                    ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Removes the sink by its descriptor id and returns the collection's result. It returns False
    ''' once Dispose has cleared the callback collection.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareActionEvents) As Boolean Implements PWID.IPACTwareAction.RemoveEventSink
        Dim key As PWID.IPACTwareDescriptor

        RemoveEventSink = False
        Try
            TraceIn()
            If Not (m_CallbackCol Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                RemoveEventSink = m_CallbackCol.Remove(key.id)
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Sends BeforeNewProject to IPACTwareActionEvents2 sinks, then runs PrepareUnloadProject.
    ''' Inside a transaction it removes all project and plant nodes, sets the name, clears both
    ''' change flags and clears both selections. OnNewProject goes to every action sink in every
    ''' case with the final result, including when the user cancelled.
    ''' </summary>
    Public Function NewProject(ByVal name As String, ByVal mode As PWID.PACTwareEnumSaveMode) As Boolean Implements PWID.IPACTwareAction.NewProject
        Dim lngCounter As Long
        Dim objProject As clsProject
        Dim processingcallbacks As clsCollection
        Dim transactionid As String
        Dim actionCallback As IPACTwareActionEvents
        Dim obj As Object

        NewProject = False
        Try
            TraceIn()

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).BeforeNewProject()
                End If
            Next

            ' False here (a window refused, the dialog was cancelled, or the save failed) skips
            ' the whole transaction.
            NewProject = PrepareUnloadProject(mode)

            If (NewProject) Then
                transactionid = Me.DoTransactionStart
                ' An empty project or plant needs no removal. A failed project removal skips the
                ' plant removal and the reset below.
                If (PWBO.Project.Collection.Count > 0) Then
                    objProject = CType(PWBO.Project, clsProject)
                    NewProject = objProject.RemoveAllNodes
                Else
                    NewProject = True
                End If

                If (NewProject) Then
                    If (PWBO3.Plant.Collection.Count > 0) Then
                        NewProject = CType(PWBO3.Plant, clsPlant).RemoveAllNodes
                    End If
                End If

                If (NewProject) Then
                    ' Brings the debug trace state back in line with whether any log sink is
                    ' registered.
                    SetDebugState(CType(PWBO, PWID.IPACTwareLog3).LogActive)
                    With CType(PWBO.Project, clsProject)
                        .ProjectName = name
                        .SetChangeFlag(False)
                    End With
                    PWBO.SelectedProjectNode = Nothing
                    PWBO3.SelectedPlantNode = Nothing
                    CType(PWBO3.Plant, clsPlant).SetChangeFlag(False)
                End If
                Me.DoTransactionEnd(transactionid, True)
            End If

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                If (actionCallback Is Nothing) Then Exit For
                actionCallback.OnNewProject(NewProject)
            Next

            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Starts loading a project. The transaction is opened and project-node selection events are
    ''' blocked before the old project is unloaded. On a successful LoadData the transaction id
    ''' becomes the async load reference and the UI kernel runs the registered load providers.
    ''' OnStartAsyncAction then sends OnOpenProject, unblocks and ends the transaction. Only on
    ''' failure does this method do those three steps itself, so True means the load is still in
    ''' progress.
    ''' </summary>
    Public Function OpenProject(ByVal name As String, ByVal mode As PWID.PACTwareEnumSaveMode) As Boolean Implements PWID.IPACTwareAction.OpenProject
        Dim lngCounter As Integer
        Dim processingcallbacks As clsCollection
        Dim transactionid As String
        Dim actionCallback As IPACTwareActionEvents
        Dim obj As Object

        OpenProject = False
        Try
            TraceIn()

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).BeforeOpenProject()
                End If
            Next

            transactionid = Me.DoTransactionStart
            PWBOPriv.BlockSelectedProjectNode = True
            OpenProject = PrepareUnloadProject(mode)
            If (OpenProject) Then
                OpenProject = PWDBInt.LoadData(name)
                ' Called whether or not LoadData succeeded, because both outcomes end with
                ' EndProjectLoad: the failure branch below or OnStartAsyncAction.
                CType(PWBO.Project, clsProject).StartProjectLoad()
                If (OpenProject) Then
                    m_LoadActionReference = transactionid
                    Dim sTitle As String = MainLanguage.GetString("clsPWBO", "LoadActionTitle", "Lade Projekt")
                    ' The title text comes from the language resources, and the German string is
                    ' only the default when no entry is found.
                    OpenProject = CType(PWPOUiKernel, IPACTwareUIKernel3).StartAsyncAction(m_LoadActionReference, sTitle, m_LoadActionCallbackCol)
                End If
                If Not OpenProject Then
                    With CType(PWBO.Project, clsProject)
                        .ProjectName = ""
                        .EndProjectLoad()
                    End With
                End If
            End If

            ' Also covers the case where PrepareUnloadProject refused, so the block set above is
            ' always lifted and the transaction started above is always ended on this path.
            If Not OpenProject Then
                PWBOPriv.BlockSelectedProjectNode = False
                Me.DoTransactionEnd(transactionid, True)
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    actionCallback.OnOpenProject(OpenProject)
                Next
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
            ' Lifting the block in the handler keeps selection events from staying suppressed
            ' after an exception.
            PWBOPriv.BlockSelectedProjectNode = False
        End Try
    End Function

    ''' <summary>
    ''' Normal save, not a safe copy.
    ''' </summary>
    Public Function SaveProject(ByVal name As String) As Boolean Implements PWID.IPACTwareAction.SaveProject
        Return SaveProject(name, False)
    End Function


    ''' <summary>
    ''' Tests that the catalogue file can be opened for appending, showing message 216 if not. It
    ''' then asks every action sink through ScanDeviceCatalogueValid whether a scan is allowed, and
    ''' finally starts the step-wise scan in ReadNextDeviceCatalogue. True means the scan was
    ''' started, and its end is reported later through OnScanDeviceCatalgue(True). If any check
    ''' fails, OnScanDeviceCatalgue(False) is sent at once.
    ''' </summary>
    Public Function ScanDeviceCatalogue() As Boolean Implements IPACTwareAction.ScanDeviceCatalogue
        Dim actionCallback As IPACTwareActionEvents
        Dim processingcallbacks As clsCollection
        Dim lngCounter As Integer
        Dim lngFileHandle As Integer
        Dim obj As Object

        ScanDeviceCatalogue = False
        Try
            TraceIn()

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).BeforeScanDeviceCatalogue()
                End If
            Next

            ScanDeviceCatalogue = True
            lngFileHandle = FreeFile()
            Try
                ' Opening and closing only tests access to the file. Append mode creates it if it
                ' is missing and writes nothing.
                FileOpen(lngFileHandle, PACTware.CommonAppSettingsPath & "PACTWARE.CAT", OpenMode.Append, OpenAccess.ReadWrite)
                FileClose(lngFileHandle)
            Catch
                ScanDeviceCatalogue = False
            End Try
            If Not ScanDeviceCatalogue Then
                ShowMessage(216, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
            End If
            If (ScanDeviceCatalogue) Then
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    ' A single sink can veto, and the loop continues so that every sink is still
                    ' asked.
                    If Not (actionCallback.ScanDeviceCatalogueValid) Then
                        'Vorgang abbrechen
                        ScanDeviceCatalogue = False
                    End If
                Next
            End If

            If (ScanDeviceCatalogue) Then
                ' Fresh accumulator and cursor, where position 0 makes the first step ask device
                ' 1.
                m_CatalogueScan = New clsCatalogueNodeCollection
                m_DoColPos = 0
                ReadNextDeviceCatalogue(Nothing, False)
            Else
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    actionCallback.OnScanDeviceCatalgue(False)
                Next

            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the hidden safe copy that SaveProject(name, True) writes, building the path the same
    ''' way. An empty name falls back to the project name and then to SAFECOPY.PW4 in the common
    ''' settings folder, and the file name gets the prefix ~$, so dir\a.pw4 becomes dir\~$a.pw4. A
    ''' missing file still counts as success.
    ''' </summary>
    Public Function KillSaveCopy(ByVal name As String) As Boolean Implements PWID.IPACTwareAction.KillSaveCopy
        Dim strPath As String
        Dim strName As String

        KillSaveCopy = False
        Try
            TraceIn()

            If (name = "") Then
                name = m_Project.Name
                If (name = "") Then name = PACTware.CommonAppSettingsPath & "SAFECOPY.PW4"
            End If
            strPath = IO.Path.GetDirectoryName(name)
            strName = IO.Path.GetFileName(name)

            name = IO.Path.Combine(strPath, "~$" & strName)
            If (System.IO.File.Exists(name)) Then System.IO.File.Delete(name)
            KillSaveCopy = True

            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Raised after every save attempt, safe copy or not, and by SaveTemplate with an empty name,
    ''' before the action sinks are told.
    ''' </summary>
    Public Event OnSaveProject(sender As Object, e As IOnSaveProjectEventArgs) Implements IPACTwareAction.OnSaveProject

    ''' <summary>
    ''' A normal save sends BeforeSaveProject and starts a transaction. It then calls SaveData,
    ''' raises the OnSaveProject event and ends the transaction. OnSaveProject goes to action sinks
    ''' only on success, and OnSaveProject2 with the result goes to every IPACTwareActionEvents2
    ''' sink. A safe copy skips all sinks and the transaction, rewrites the name to the ~$ form
    ''' described at KillSaveCopy, and marks the written file hidden.
    ''' </summary>
    Public Function SaveProject(ByVal name As String, ByVal safecopy As Boolean) As Boolean Implements PWID.IPACTwareAction.SaveProject
        Dim actionCallback As IPACTwareActionEvents
        Dim lngCounter As Long
        Dim transactionid As String
        Dim obj As Object
        Dim processingcallbacks As clsCollection
        Dim strName, strPath As String

        SaveProject = False
        Try
            TraceIn()

            transactionid = ""
            If Not (safecopy) Then

                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    obj = processingcallbacks.Item(lngCounter)
                    If TypeOf obj Is IPACTwareActionEvents2 Then
                        CType(obj, IPACTwareActionEvents2).BeforeSaveProject()
                    End If
                Next

                transactionid = Me.DoTransactionStart
            Else
                If (name = "") Then
                    name = m_Project.Name
                    If (name = "") Then name = PACTware.CommonAppSettingsPath & "SAFECOPY.PW4"
                End If
                strPath = System.IO.Path.GetDirectoryName(name)
                strName = System.IO.Path.GetFileName(name)

                name = IO.Path.Combine(strPath, "~$" & strName)
            End If


            SaveProject = PWDBInt.SaveData(name)


            ' The Using block disposes the args as soon as the handlers return, so handlers must
            ' not keep them.
            Using args As clsOnSaveProjectEventArgs = New clsOnSaveProjectEventArgs(name, SaveProject, safecopy)
                RaiseEvent OnSaveProject(Me, args)
            End Using

            If Not (safecopy) Then
                Me.DoTransactionEnd(transactionid, True)

                If (SaveProject) Then

                    processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                    For lngCounter = 1 To processingcallbacks.Count
                        actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                        If (actionCallback Is Nothing) Then Exit For
                        actionCallback.OnSaveProject()
                    Next

                End If

                processingcallbacks = CType(m_CallbackCol.Clone(), clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    obj = processingcallbacks.Item(lngCounter)
                    If TypeOf obj Is IPACTwareActionEvents2 Then
                        CType(obj, IPACTwareActionEvents2).OnSaveProject2(SaveProject)
                    End If
                Next
            Else
                If (SaveProject) Then
                    Try
                        ' ORing Hidden into the existing attributes keeps the others. A failure
                        ' here is ignored and does not change the result.
                        IO.File.SetAttributes(name, IO.FileAttributes.Hidden Or IO.File.GetAttributes(name))
                    Catch ex As Exception

                    End Try
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as OpenProject, but the data comes from PWDBInt.OpenTemplate. Sinks see
    ''' BeforeOpenProject and OnOpenProject just as for a project, and completion likewise arrives
    ''' in OnStartAsyncAction.
    ''' </summary>
    Public Function OpenTemplate(ByVal mode As PWID.PACTwareEnumSaveMode) As Boolean Implements PWID.IPACTwareAction.OpenTemplate
        Dim lngCounter As Integer
        Dim processingcallbacks As clsCollection
        Dim transactionid As String
        Dim actionCallback As IPACTwareActionEvents
        Dim obj As Object

        OpenTemplate = False
        Try
            TraceIn()

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).BeforeOpenProject()
                End If
            Next

            transactionid = Me.DoTransactionStart
            PWBOPriv.BlockSelectedProjectNode = True
            OpenTemplate = PrepareUnloadProject(mode)
            If (OpenTemplate) Then
                OpenTemplate = PWDBInt.OpenTemplate()
                CType(PWBO.Project, clsProject).StartProjectLoad()
                If (OpenTemplate) Then
                    m_LoadActionReference = transactionid
                    Dim sTitle As String = MainLanguage.GetString("clsPWBO", "LoadActionTitle", "Lade Projekt")
                    OpenTemplate = CType(PWPOUiKernel, IPACTwareUIKernel3).StartAsyncAction(m_LoadActionReference, sTitle, m_LoadActionCallbackCol)
                End If
                If Not OpenTemplate Then
                    With CType(PWBO.Project, clsProject)
                        .ProjectName = ""
                        .EndProjectLoad()
                    End With
                End If
            End If
            If Not OpenTemplate Then
                PWBOPriv.BlockSelectedProjectNode = False
                Me.DoTransactionEnd(transactionid, True)
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    actionCallback.OnOpenProject(OpenTemplate)
                Next
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
            PWBOPriv.BlockSelectedProjectNode = False
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as a normal SaveProject, but it writes through PWDBInt.SaveTemplate and raises
    ''' OnSaveProject with an empty name.
    ''' </summary>
    Public Function SaveTemplate() As Boolean Implements PWID.IPACTwareAction.SaveTemplate
        Dim actionCallback As IPACTwareActionEvents
        Dim processingcallbacks As clsCollection
        Dim lngCounter As Long
        Dim transactionid As String
        Dim obj As Object

        SaveTemplate = False
        Try
            TraceIn()

            transactionid = ""
            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).BeforeSaveProject()
                End If
            Next
            transactionid = Me.DoTransactionStart
            SaveTemplate = PWDBInt.SaveTemplate()

            Using args As clsOnSaveProjectEventArgs = New clsOnSaveProjectEventArgs("", SaveTemplate, False)
                RaiseEvent OnSaveProject(Me, args)
            End Using

            Me.DoTransactionEnd(transactionid, True)

            If (SaveTemplate) Then
                ' Reuses the snapshot taken before the save, so a sink registered during the save
                ' does not get OnSaveProject.
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    actionCallback.OnSaveProject()
                Next
            End If

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                obj = processingcallbacks.Item(lngCounter)
                If TypeOf obj Is IPACTwareActionEvents2 Then
                    CType(obj, IPACTwareActionEvents2).OnSaveProject2(SaveTemplate)
                End If
            Next
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps the user-defined dialog keys to control names: SAVEDIALOG, which PrepareUnloadProject
    ''' shows, to ctrlChanged, and PROGRESSDIALOG to ctrlProgress. Any other type or key gives an
    ''' empty string.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        GetUserInterfaceProgId = ""
        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                    Select Case typinfo
                        Case PACTWareConstants.SAVEDIALOG
                            GetUserInterfaceProgId = "ctrlChanged"
                        Case PACTWareConstants.PROGRESSDIALOG
                            GetUserInterfaceProgId = "ctrlProgress"
                    End Select
            End Select
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Fixed descriptor id of the kernel object, the same for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            IPACTwareDescriptor_id = "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            IPACTwareDescriptor_typ = PACTwareEnumObjectTyp.ID_PWBO
        End Get
    End Property

#Region "EEVENTS IPACTwareCatalogueNodeEvents - Implementation"

    ''' <summary>
    ''' Called by a device in answer to GetCatalogueNodes. The next scan step is queued on the GUI
    ''' side through PWPOGuiInvoke.BeginInvoke with the delegate's argument order. The direct call
    ''' below is the fallback when no invoke handle is returned.
    ''' </summary>
    Public Sub OnGetCatalogueNodes(ByVal nodes As PWID.IPACTwareCatalogueNodeCollection) Implements PWID.IPACTwareDeviceEvents.OnGetCatalogueNodes
        Try
            TraceIn()
            If PWPOGuiInvoke.BeginInvoke(New DelegateReadNextDeviceCatalogue(AddressOf ReadNextDeviceCatalogue), New Object() {nodes, False}) Is Nothing Then
                ' If BeginInvoke return nothing the thread nearly leave
                ReadNextDeviceCatalogue(nodes, False)
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The kernel does not act on device node events. The empty handlers only fulfil
    ''' IPACTwareDeviceEvents.
    ''' </summary>
    Public Sub OnCreateNode(node As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnCreateNode
    End Sub

    Public Sub OnDeleteNode(node As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnDeleteNode
    End Sub

    Public Sub OnMoveNode(node As IPACTwareProjectNode, newparentnode As IPACTwareProjectNode, oldparentnode As IPACTwareProjectNode) Implements IPACTwareDeviceEvents.OnMoveNode
    End Sub

#End Region

#Region "EVENTS IPACTwareLog"

    ''' <summary>
    ''' Logging is active exactly while at least one IPACTwareLog sink is registered. Adding the
    ''' first one switches the debug state on and sends OnLogActive(True) to the IPACTwareLogEvents3
    ''' sinks. Later sinks change nothing, and a duplicate id is refused and reported.
    ''' </summary>
    Public Function IPACTwareLog_AddEventSink(ByVal sink As PWID.IPACTwareLogEvents) As Boolean Implements PWID.IPACTwareLog.AddEventSink
        Dim key As PWID.IPACTwareDescriptor
        Dim lngCounter As Integer
        Dim processingcallbacks As clsCollection
        Dim sink3 As PWID.IPACTwareLogEvents3

        IPACTwareLog_AddEventSink = False
        Try
            TraceIn()
            If Not (m_LogCallbackCol Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                IPACTwareLog_AddEventSink = m_LogCallbackCol.Add(sink, key.id)
                If IPACTwareLog_AddEventSink Then
                    If (m_LogCallbackCol.Count = 1) Then
                        SetDebugState(True)

                        processingcallbacks = CType(m_LogCallbackCol3.Clone, clsCollection)
                        For lngCounter = 1 To processingcallbacks.Count
                            sink3 = CType(processingcallbacks.Item(lngCounter), IPACTwareLogEvents3)
                            If (sink3 IsNot Nothing) Then
                                sink3.OnLogActive(True)
                            End If
                        Next

                    End If
                Else
                    ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors adding: removing the last sink switches the debug state off and sends
    ''' OnLogActive(False). A sink that was not registered leaves the state unchanged.
    ''' </summary>
    Public Function IPACTwareLog_RemoveEventSink(ByVal sink As PWID.IPACTwareLogEvents) As Boolean Implements PWID.IPACTwareLog.RemoveEventSink
        Dim key As PWID.IPACTwareDescriptor
        Dim lngCounter As Integer
        Dim processingcallbacks As clsCollection
        Dim sink3 As PWID.IPACTwareLogEvents3

        IPACTwareLog_RemoveEventSink = False
        Try
            TraceIn()
            If Not (m_LogCallbackCol Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                IPACTwareLog_RemoveEventSink = m_LogCallbackCol.Remove(key.id)
                If (IPACTwareLog_RemoveEventSink) Then
                    If (m_LogCallbackCol.Count = 0) Then
                        SetDebugState(False)

                        processingcallbacks = CType(m_LogCallbackCol3.Clone, clsCollection)
                        For lngCounter = 1 To processingcallbacks.Count
                            sink3 = CType(processingcallbacks.Item(lngCounter), IPACTwareLogEvents3)
                            If (sink3 IsNot Nothing) Then
                                sink3.OnLogActive(False)
                            End If
                        Next

                    End If
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Short form without a destination that forwards to the four-argument Add, which leaves
    ''' Destination as Nothing.
    ''' </summary>
    Public Overloads Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumLogTyp, ByVal desc As String) Implements PWID.IPACTwareLog.Add
        Add(src, Nothing, typ, desc)
    End Sub

    ''' <summary>
    ''' Drops every entry by replacing the store, then sends OnClear to each sink. Ids passed out
    ''' earlier now give Nothing from LogItem.
    ''' </summary>
    Public Sub Clear() Implements PWID.IPACTwareLog.Clear
        Dim lngCounter As Integer
        Dim tmpEvent As PWID.IPACTwareLogEvents
        Dim processingcallbacks As clsCollection
        m_LogCol = New Collection
        processingcallbacks = CType(m_LogCallbackCol.Clone, clsCollection)
        For lngCounter = 1 To processingcallbacks.Count
            tmpEvent = CType(processingcallbacks.Item(lngCounter), PWID.IPACTwareLogEvents)
            'Zum abkoppeln zugelassen
            If Not (tmpEvent Is Nothing) Then
                tmpEvent.OnClear()
            End If
        Next
    End Sub

    Public ReadOnly Property LogCount() As Integer Implements PWID.IPACTwareLog.LogCount
        Get
            Return m_LogCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Accepts whatever key or index the VB Collection accepts. A missing entry gives Nothing
    ''' instead of an exception.
    ''' </summary>
    Private ReadOnly Property IPACTwareLog_Item(ByVal id As Object) As PWID.IPACTwareLogDescriptor Implements PWID.IPACTwareLog.LogItem
        Get
            Try
                IPACTwareLog_Item = CType(m_LogCol.Item(id), PWID.IPACTwareLogDescriptor)
            Catch ex As System.Exception
                IPACTwareLog_Item = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Entries are stored only while a log sink is registered, so nothing is collected while
    ''' logging is inactive. Each entry is keyed by its own descriptor id, and sinks get only that
    ''' key in OnAdd and fetch the entry through LogItem.
    ''' </summary>
    Public Overloads Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal dest As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumLogTyp, ByVal desc As String) Implements PWID.IPACTwareLog3.Add
        Dim lngCounter As Integer
        Dim objLogDescriptor As clsLogDescriptor
        Dim strKey As String
        Dim tmpEvent As PWID.IPACTwareLogEvents
        Dim processingcallbacks As clsCollection

        ' Returning before the descriptor is created also means no time stamp is taken and
        ' LogCount stays unchanged.
        If (m_LogCallbackCol.Count = 0) Then Exit Sub

        objLogDescriptor = New clsLogDescriptor
        objLogDescriptor.Init(src, dest, desc, typ)
        strKey = CType(objLogDescriptor, PWID.IPACTwareDescriptor).id
        m_LogCol.Add(objLogDescriptor, strKey)

        processingcallbacks = CType(m_LogCallbackCol.Clone, clsCollection)
        For lngCounter = 1 To processingcallbacks.Count
            tmpEvent = CType(processingcallbacks.Item(lngCounter), PWID.IPACTwareLogEvents)
            If Not (tmpEvent Is Nothing) Then
                'Zum abkoppeln zugelassen
                tmpEvent.OnAdd(strKey)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sinks here only receive OnLogActive and do not count toward LogActive. A duplicate id is
    ''' refused and reported.
    ''' </summary>
    Public Function AddEventSink3(ByVal sink As PWID.IPACTwareLogEvents3) As Boolean Implements PWID.IPACTwareLog3.AddEventSink3
        Dim key As PWID.IPACTwareDescriptor

        AddEventSink3 = False
        Try
            TraceIn()
            If Not (m_LogCallbackCol3 Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                AddEventSink3 = m_LogCallbackCol3.Add(sink, key.id)
                If Not AddEventSink3 Then

                    ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    Public Function RemoveEventSink3(ByVal sink As PWID.IPACTwareLogEvents3) As Boolean Implements PWID.IPACTwareLog3.RemoveEventSink3
        Dim key As PWID.IPACTwareDescriptor

        RemoveEventSink3 = False
        Try
            TraceIn()
            If Not (m_LogCallbackCol3 Is Nothing) Then
                key = CType(sink, PWID.IPACTwareDescriptor)
                RemoveEventSink3 = m_LogCallbackCol3.Remove(key.id)
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' True while m_LogCallbackCol holds any sink. It also gives False after Dispose has cleared
    ''' the collection.
    ''' </summary>
    Public ReadOnly Property LogActive As Boolean Implements IPACTwareLog3.LogActive
        Get
            Dim blnState As Boolean

            blnState = False
            If Not m_LogCallbackCol Is Nothing Then
                blnState = m_LogCallbackCol.Count > 0
            End If
            Return blnState
        End Get
    End Property

#End Region

#Region "Events IPACTwareKernel"

    ''' <summary>
    ''' Registers a kernel sink for catalogue, project and clipboard selection events, keyed by
    ''' descriptor id. The sink must implement IPACTwareDescriptor, otherwise the cast throws and
    ''' the result stays False.
    ''' </summary>
    Public Function IPACTwareKernel_AddEventSink(ByVal sink As PWID.IPACTwareKernelEvents) As Boolean Implements PWID.IPACTwareKernel.AddEventSink
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareKernel_AddEventSink = False
        Try
            TraceIn()

            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareKernel_AddEventSink = m_KernelCallbackCol.Add(sink, key.id)
            If Not IPACTwareKernel_AddEventSink Then

                ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
            End If

            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    Public Function IPACTwareKernel_RemoveEventSink(ByVal sink As PWID.IPACTwareKernelEvents) As Boolean Implements PWID.IPACTwareKernel.RemoveEventSink
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareKernel_RemoveEventSink = True
        Try
            TraceIn()
            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareKernel_RemoveEventSink = m_KernelCallbackCol.Remove(key.id)
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Assigning the current node again does nothing. Otherwise each kernel sink gets
    ''' OnSelectCatalogueNode. Unlike the project node, this selection is never blocked.
    ''' </summary>
    Public Property SelectedCatalogueNode() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareKernel.SelectedCatalogueNode
        Get
            SelectedCatalogueNode = m_SelectedCatalogueNode
        End Get
        Set(ByVal Value As PWID.IPACTwareCatalogueNode)
            Dim lngCounter As Integer
            Dim kernelCallback As PWID.IPACTwareKernelEvents
            Dim kernelCallbackColClone As clsCollection

            If (m_SelectedCatalogueNode Is Value) Then Exit Property
            m_SelectedCatalogueNode = Value

            kernelCallbackColClone = CType(m_KernelCallbackCol.Clone, clsCollection)
            For lngCounter = 1 To kernelCallbackColClone.Count
                kernelCallback = CType(kernelCallbackColClone.Item(lngCounter), PWID.IPACTwareKernelEvents)
                If (kernelCallback Is Nothing) Then Exit For
                kernelCallback.OnSelectCatalogueNode(Value)
            Next


        End Set
    End Property


    ''' <summary>
    ''' A new value is always stored, but while BlockSelectedProjectNode is set no event goes out.
    ''' Unblocking then sends a single catch-up notification with the node current at that time.
    ''' </summary>
    Public Property SelectedProjectNode() As PWID.IPACTwareProjectNode Implements PWID.IPACTwareKernel.SelectedProjectNode
        Get
            SelectedProjectNode = m_SelectedProjectNode
        End Get
        Set(ByVal Value As PWID.IPACTwareProjectNode)
            Dim lngCounter As Integer
            Dim kernelCallback As PWID.IPACTwareKernelEvents
            Dim kernelCallbackColClone As clsCollection

            If (m_SelectedProjectNode Is Value) Then Exit Property
            m_SelectedProjectNode = Value
            If Not (m_SelectedProjectNodeBlocked) Then
                kernelCallbackColClone = CType(m_KernelCallbackCol.Clone, clsCollection)
                For lngCounter = 1 To kernelCallbackColClone.Count
                    kernelCallback = CType(kernelCallbackColClone.Item(lngCounter), PWID.IPACTwareKernelEvents)
                    If (kernelCallback Is Nothing) Then Exit For
                    kernelCallback.OnSelectProjectNode(Value)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rule as the other selections: an unchanged value is ignored, and a change goes to every
    ''' kernel sink up to the first Nothing entry.
    ''' </summary>
    Public Property SelectedClipboardNode() As PWID.IPACTwareProjectNode Implements PWID.IPACTwareKernel.SelectedClipboardNode
        Get
            SelectedClipboardNode = m_SelectedClipboardNode
        End Get
        Set(ByVal Value As PWID.IPACTwareProjectNode)
            Dim lngCounter As Integer
            Dim kernelCallback As PWID.IPACTwareKernelEvents
            Dim kernelCallbackColClone As clsCollection

            If (Value Is m_SelectedClipboardNode) Then Exit Property
            m_SelectedClipboardNode = Value

            kernelCallbackColClone = CType(m_KernelCallbackCol.Clone, clsCollection)
            For lngCounter = 1 To kernelCallbackColClone.Count
                kernelCallback = CType(kernelCallbackColClone.Item(lngCounter), PWID.IPACTwareKernelEvents)
                If (kernelCallback Is Nothing) Then Exit For
                kernelCallback.OnSelectClipboardNode(Value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the collection last installed through CatalogueInt, which is replaced when a scan
    ''' completes.
    ''' </summary>
    Public Function Catalogue() As PWID.IPACTwareCatalogueNodeCollection Implements PWID.IPACTwareKernel.Catalogue
        Catalogue = Nothing
        Try
            TraceIn()
            Catalogue = m_Catalogue
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    Public Function Clipboard() As PWID.IPACTwareProject Implements PWID.IPACTwareKernel.Clipboard
        Clipboard = Nothing
        Try
            TraceIn()
            Clipboard = m_Clipboard
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    Function Database() As PWID.IPACTwareDatabase Implements PWID.IPACTwareKernel.Database
        Database = Nothing
        Try
            TraceIn()
            Database = PWDB
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    Function GetLastError(ByRef errornum As Integer, ByRef errordesc As String) As Boolean Implements PWID.IPACTwareKernel.GetLastError
        Try
            TraceIn()
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    Function Project() As PWID.IPACTwareProject Implements PWID.IPACTwareKernel.Project
        Project = Nothing
        Try
            TraceIn()
            Project = m_Project
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    Function UserInterface() As PWID.IPACTwareUIKernel Implements PWID.IPACTwareKernel.UserInterface
        UserInterface = Nothing
        Try
            TraceIn()
            UserInterface = PWPOUiKernel
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    Function UserAuthentication() As PWID.IPACTwareUserAuthentication Implements PWID.IPACTwareKernel.UserAuthentication
        UserAuthentication = Nothing
        Try
            TraceIn()
            UserAuthentication = PWUA
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    Public ReadOnly Property UserName() As String Implements PWID.IPACTwareKernel.UserName
        Get
            Return PWUA.UserName
        End Get
    End Property

    ''' <summary>
    ''' Value captured by PWUA.Login during Initialise.
    ''' </summary>
    Public ReadOnly Property UserRole() As PACTwareEnumUserRole Implements PWID.IPACTwareKernel.UserRole
        Get
            Return m_UserRole
        End Get
    End Property

    ''' <summary>
    ''' Current LCID of MainLanguage, which changes through the IPACTwareKernelInt.Language setter.
    ''' </summary>
    Public ReadOnly Property Language() As Integer Implements PWID.IPACTwareKernel.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
    End Property

#End Region

#Region "Events IPACTwareKernel3"

    ''' <summary>
    ''' Registers a sink for IPACTwareKernelEvents3, which is notified of plant-node selection.
    ''' Duplicates are refused and reported.
    ''' </summary>
    Public Function IPACTwareKernel3_AddEventSink3(ByVal sink As PWID.IPACTwareKernelEvents3) As Boolean Implements PWID.IPACTwareKernel3.AddEventSink3
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareKernel3_AddEventSink3 = False
        Try
            TraceIn()

            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareKernel3_AddEventSink3 = m_KernelCallbackCol3.Add(sink, key.id)
            If Not IPACTwareKernel3_AddEventSink3 Then

                ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
            End If

            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ReadOnly Property Plant() As PWID.IPACTwarePlant3 Implements PWID.IPACTwareKernel3.Plant
        Get
            Plant = m_Plant
        End Get
    End Property


    Public Function IPACTwareKernel3_RemoveEventSink3(ByVal sink As PWID.IPACTwareKernelEvents3) As Boolean Implements PWID.IPACTwareKernel3.RemoveEventSink3
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareKernel3_RemoveEventSink3 = True
        Try
            TraceIn()
            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareKernel3_RemoveEventSink3 = m_KernelCallbackCol3.Remove(key.id)
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Unchanged values are ignored. A change is sent only to the IPACTwareKernelEvents3 sinks, not
    ''' to those registered through IPACTwareKernel.AddEventSink.
    ''' </summary>
    Public Property SelectedPlantNode() As PWID.IPACTwarePlantNode3 Implements PWID.IPACTwareKernel3.SelectedPlantNode
        Get
            Return m_SelectedPlantNode
        End Get
        Set(ByVal Value As PWID.IPACTwarePlantNode3)
            Dim lngCounter As Integer
            Dim kernelCallback As PWID.IPACTwareKernelEvents3
            Dim kernelCallbackColClone As clsCollection

            If (m_SelectedPlantNode Is Value) Then Exit Property
            m_SelectedPlantNode = Value

            kernelCallbackColClone = CType(m_KernelCallbackCol3.Clone, clsCollection)
            For lngCounter = 1 To kernelCallbackColClone.Count
                kernelCallback = CType(kernelCallbackColClone.Item(lngCounter), PWID.IPACTwareKernelEvents3)
                If (kernelCallback Is Nothing) Then Exit For
                kernelCallback.OnSelectPlantNode(Value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The device objects loaded in Initialise, in registry section order. The catalogue scan walks
    ''' them by index.
    ''' </summary>
    Public Function DeviceObjects() As PWID.IPACTwareDeviceCollection Implements PWID.IPACTwareKernelInt.DeviceObjects
        DeviceObjects = Nothing
        Try
            TraceIn()
            DeviceObjects = m_DOCol
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

#End Region

#Region "Events IPACTwareKernelInt "


    ''' <summary>
    ''' Brings the kernel up in a fixed order and returns False at the first missing piece. The
    ''' order is: settings folder and language, UI references, database, user authentication and
    ''' login, and device objects from the PWDO registry sections. Then come the catalogue (loaded
    ''' or rescanned), the plant, project and clipboard, diagnosis scan manager and data, and
    ''' finally debug state and registration with the UI kernel. Device objects must exist before a
    ''' rescan, which walks them.
    ''' </summary>
    Function Initialise(ByVal kernel As PWID.IPACTwareUIKernel) As Boolean Implements PWID.IPACTwareKernelInt.Initialise
        Dim lngCounter As Integer
        Dim strSections As Collection
        Dim diagnosis2 As PWID.IPACTwareDiagnosis2
        Dim fUpdateRequest As Boolean
        Dim strModificationFlag As String
        Dim objDO As IPACTwareDevice
        Dim objDOInt As IPACTwareDeviceInt
        Dim strAppSettingsPath As String

        Initialise = False
        Try
            TraceIn()

            'KERNELVERZEICHNIS FÜR COMMONAPPSETTINGS!
            PACTware = New clsPACTware
            MainLanguage = New clsLanguage(PACTware, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", &H407)

            ' Takes over the UI kernel's language before any localized text is produced.
            MainLanguage.SetLanguageLcid(kernel.Language)

            strAppSettingsPath = PACTware.CommonAppSettingsPath
            ' On Windows a newly created folder gets a full-control allow rule for the world SID,
            ' inherited by files and subfolders. A folder that already exists is left as it is.
            If Not (IO.Directory.Exists(strAppSettingsPath)) Then
                IO.Directory.CreateDirectory(strAppSettingsPath)
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then ' the ACL calls exist on Windows only
                Dim sid As New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
                Dim groupEveryone As System.Security.Principal.NTAccount = sid.Translate(GetType(System.Security.Principal.NTAccount))

                Dim directorySecurity As System.Security.AccessControl.DirectorySecurity = IO.Directory.GetAccessControl(strAppSettingsPath)
                Dim rule = New System.Security.AccessControl.FileSystemAccessRule(
                    groupEveryone,
                    System.Security.AccessControl.FileSystemRights.FullControl,
                    System.Security.AccessControl.InheritanceFlags.ObjectInherit Or System.Security.AccessControl.InheritanceFlags.ContainerInherit,
                    System.Security.AccessControl.PropagationFlags.None,
                    System.Security.AccessControl.AccessControlType.Allow)
                directorySecurity.AddAccessRule(rule)
                IO.Directory.SetAccessControl(PACTware.CommonAppSettingsPath, directorySecurity)
                End If
            End If

            ' The same UI kernel object serves as UI kernel, GUI invoker and window collection.
            PWPOUiKernel = kernel
            PWPOGuiInvoke = kernel
            PWPOWindowCol = kernel

            'Laden der Datenbankobjekte
            PWDB = CType(LoadObject("PWDB", "PWID.IPACTwareDatabase"), PWID.IPACTwareDatabase)
            If (PWDB Is Nothing) Then Exit Function
            PWDBInt = CType(PWDB, PWID.IPACTwareDatabaseInt)
            ' The database is initialised before user authentication, and both receive the kernel
            ' through PWBO.
            If Not PWDBInt.Initialise(PWBO) Then Exit Function
            PWUA = CType(LoadObject("PWUA", "PWID.IPACTwareUserAuthentication"), PWID.IPACTwareUserAuthentication)
            If (PWUA Is Nothing) Then Exit Function
            If Not PWUA.Initialise(PWBO) Then Exit Function

            m_Name = ""
            ' m_Name is passed to Login, and a role of ID_USER_NOTHING ends start-up with False.
            m_UserRole = PWUA.Login(m_Name)
            If (m_UserRole = PWID.PACTwareEnumUserRole.ID_USER_NOTHING) Then Exit Function

            strSections = clsRegistry.EnumerateSections(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryPath & "\PWDO")
            If (strSections Is Nothing) Then strSections = New Collection
            ' Having no device sections only shows message 208, and start-up continues without
            ' devices.
            If (strSections.Count = 0) Then
                ShowMessage(208, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
            End If

            For lngCounter = 1 To strSections.Count
                objDO = CType(LoadObject("PWDO\" + strSections.Item(lngCounter), "PWID.IPACTwareDevice"), PWID.IPACTwareDevice)
                objDOInt = CType(objDO, IPACTwareDeviceInt)
                ' A section whose object cannot be loaded is skipped, so the device list may be
                ' shorter than the section list.
                If Not (objDO Is Nothing) Then
                    objDOInt.Initialise(Me)
                    m_DOIntCol.Add(objDO)
                End If
            Next
            ' An empty catalogue that LoadCatalogue fills from PACTWARE.CAT when the file exists.
            CatalogueInt = New clsCatalogueNodeCollection

            ' A rescan is requested when the catalogue file is missing or fails to load, or when
            ' the registry ModificationFlag is non-empty and differs from the copy stored after
            ' the last scan. It is also requested when the command line contains /INITDB in any
            ' letter case.
            fUpdateRequest = False
            If Not (fUpdateRequest) Then
                If (IO.File.Exists(PACTware.CommonAppSettingsPath & "PACTWARE.CAT")) Then
                    Try
                        fUpdateRequest = Not (m_CatalogueInt.LoadCatalogue)
                    Catch ex As System.Exception
                        fUpdateRequest = True
                    End Try
                Else
                    fUpdateRequest = True
                End If
            End If

            If Not (fUpdateRequest) Then
                strModificationFlag = CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine,
                    "SOFTWARE\FDT\DTMCatalogUpdates", "", "ModificationFlag", ""))
                If (strModificationFlag <> "") Then
                    If (strModificationFlag <> clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine,
                        PACTware.LocalMachineRegistryPath, "CatalogueAdministration", "FdtModificationFlag", "")) Then
                        fUpdateRequest = True
                    End If
                End If
            End If
            If Not (fUpdateRequest) Then
                If (InStr(UCase(Command), "/INITDB") > 0) Then fUpdateRequest = True
            End If
            If (fUpdateRequest) Then
                ' The scan finishes asynchronously in ReadNextDeviceCatalogue, which replaces the
                ' catalogue. Until then the catalogue set above stays installed.
                PWBOAction.ScanDeviceCatalogue()
            End If

            m_Plant = New clsPlant
            m_Project = New clsProject
            m_Clipboard = New clsProjectClipboard

            ' The handlers attached here are detached again in Dispose.
            m_DiagnosisScanManager = New PWDiagnosisScanManager.ScanManager(Me, PWPOGuiInvoke, MainLanguage)
            AddHandler m_DiagnosisScanManager.OnDiagnosisUpdate, AddressOf OnDiagnosisUpdateOfScanManager
            AddHandler m_DiagnosisScanManager.OnDiagnosisUpdateFinished, AddressOf OnDiagnosisUpdateFinishedOfScanManager
            AddHandler m_DiagnosisScanManager.OnDiagnosisUpdateCycleFinished, AddressOf OnDiagnosisUpdateCycleFinishedOfScanManager
            AddHandler m_DiagnosisScanManager.OnDiagnosisUpdateCancelled, AddressOf OnDiagnosisUpdateCancelledOfScanManager
            diagnosis2 = CType(m_DiagnosisScanManager, PWID.IPACTwareDiagnosis2)
            ' BeforeStartDiagnosisUpdate is declared on IPACTwareDiagnosis2, hence the cast.
            AddHandler diagnosis2.BeforeStartDiagnosisUpdate, AddressOf BeforeStartDiagnosisUpdateOfScanManager

            m_DiagnosisData = CType(LoadObject("PWDiagnosisData", "PWID.IPACTwareDiagnosisData"), PWID.IPACTwareDiagnosisData)
            If (m_DiagnosisData Is Nothing) Then Exit Function
            m_DiagnosisData.Initialize(Me, PWPOGuiInvoke)

            SetDebugState(CType(Me, PWID.IPACTwareLog3).LogActive)
            ' Registering with the UI kernel lets it deliver OnStartAsyncAction, which completes
            ' project loads.
            CType(PWPOUiKernel, PWID.IPACTwareUIKernel3).AddEventSink3(Me)

            Initialise = True
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Saves the catalogue if it has changed, then releases the UI references, user authentication,
    ''' each device object and the database. A failure in one part is caught so the rest is still
    ''' released. Authentication and device failures are swallowed without a report.
    ''' </summary>
    Sub Terminate() Implements PWID.IPACTwareKernelInt.Terminate
        Dim lngCounter As Integer
        Dim objNode As PWID.IPACTwareDevice
        Dim objInt As PWID.IPACTwareDeviceInt

        Try
            TraceIn()
            Try
                If (m_CatalogueChanged) Then m_CatalogueInt.SaveCatalogue()
            Catch ex As System.Exception
                ShowExeption(ex)
            End Try

            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing
            If (PWUA IsNot Nothing) Then
                Try
                    PWUA.Terminate()
                Catch ex As System.Exception
                End Try
                PWUA = Nothing
            End If

            For lngCounter = 1 To m_DOCol.Count
                objNode = m_DOCol.Item(lngCounter)
                objInt = CType(objNode, PWID.IPACTwareDeviceInt)
                Try
                    objInt.Terminate()
                Catch ex As System.Exception
                End Try
            Next
            If (PWDBInt IsNot Nothing) Then
                PWDBInt.Terminate()
                PWDBInt = Nothing
            End If

            PACTware = Nothing
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on a real change. The LCID goes to MainLanguage, authentication, the database,
    ''' every device object and every catalogue node. Devices receive MainLanguage.SelectedLCID
    ''' rather than Value, so they get the LCID that MainLanguage actually holds after the call.
    ''' </summary>
    Private WriteOnly Property IPACTwareKernelInt_Language() As Integer Implements PWID.IPACTwareKernelInt.Language
        Set(ByVal Value As Integer)
            Dim lngCounter As Integer
            Dim tmpDO As PWID.IPACTwareDevice
            Dim nodes As PWID.IPACTwareCatalogueNodeCollection

            If (Value <> MainLanguage.SelectedLCID) Then
                MainLanguage.SetLanguageLcid(Value, False)
                PWUA.Language = Value
                PWDBInt.Language = Value

                For lngCounter = 1 To m_DOCol.Count
                    tmpDO = m_DOCol.Item(lngCounter)
                    tmpDO.Language = MainLanguage.SelectedLCID
                Next

                nodes = PWBO.Catalogue
                For lngCounter = 1 To nodes.Count
                    nodes.Item(lngCounter).Language = Value
                Next
            End If
        End Set
    End Property

#End Region

#Region "Interface IPACTwareAction - Further Event-Implementation"

    ''' <summary>
    ''' Sends OnScanDeviceCatalgue(True) to the action sinks just as a completed scan does, then
    ''' saves the current catalogue and clears the changed flag.
    ''' </summary>
    Function SaveDeviceCatalogue() As Boolean Implements PWID.IPACTwareKernelInt.SaveDeviceCatalogue
        Dim actionCallback As IPACTwareActionEvents
        Dim lngCounter As Long
        Dim processingcallbacks As clsCollection


        SaveDeviceCatalogue = False
        Try
            TraceIn()

            processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
            For lngCounter = 1 To processingcallbacks.Count
                actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                If (actionCallback Is Nothing) Then Exit For
                actionCallback.OnScanDeviceCatalgue(True)
            Next

            CType(PWBO.Catalogue, clsCatalogueNodeCollection).SaveCatalogue()
            PWBOPriv.CatalogueChanged = False
            SaveDeviceCatalogue = True
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

#End Region

#Region "IMPLEMENTATION INTERFACE IPACTWAREERRORHANDLER"

    ''' <summary>
    ''' Sends OnAcknowledge to each error sink, and the stored errors stay in place.
    ''' </summary>
    Public Sub Acknowledge() Implements PWID.IPACTwareErrorHandler.Acknowledge
        Dim lngCounter As Integer
        Dim tmpEvent As PWID.IPACTwareErrorhandlerEvents
        Dim processingcallbacks As clsCollection

        processingcallbacks = CType(m_ErrorCallbackCol.Clone, clsCollection)
        For lngCounter = 1 To processingcallbacks.Count
            tmpEvent = CType(processingcallbacks.Item(lngCounter), PWID.IPACTwareErrorhandlerEvents)
            If (tmpEvent Is Nothing) Then Exit For
            tmpEvent.OnAcknowledge()
        Next
    End Sub

    ''' <summary>
    ''' Unlike the log, errors are stored whether or not a sink is registered. Sinks get the new id
    ''' through OnAdd and fetch the descriptor through ErrorItem.
    ''' </summary>
    Public Overloads Sub Add(ByVal src As PWID.IPACTwareDescriptor, ByVal desc As String) Implements PWID.IPACTwareErrorHandler.Add
        Dim objErrorDescriptor As clsErrorDescriptor
        Dim lngCounter As Integer
        Dim tmpEvent As PWID.IPACTwareErrorhandlerEvents
        Dim processingcallbacks As clsCollection

        objErrorDescriptor = New clsErrorDescriptor(src, desc)
        m_ErrorCol.Add(objErrorDescriptor, objErrorDescriptor.IPACTwareDescriptor_id)
        processingcallbacks = CType(m_ErrorCallbackCol.Clone, clsCollection)
        For lngCounter = 1 To processingcallbacks.Count
            tmpEvent = CType(processingcallbacks.Item(lngCounter), PWID.IPACTwareErrorhandlerEvents)
            If (tmpEvent Is Nothing) Then Exit For
            tmpEvent.OnAdd(objErrorDescriptor.IPACTwareDescriptor_id)
        Next
    End Sub

    Public Function IPACTwareErrorHandler_AddEventSink(ByVal sink As PWID.IPACTwareErrorhandlerEvents) As Boolean Implements PWID.IPACTwareErrorHandler.AddEventSink
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareErrorHandler_AddEventSink = False
        Try
            TraceIn()

            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareErrorHandler_AddEventSink = m_ErrorCallbackCol.Add(sink, key.id)
            If Not IPACTwareErrorHandler_AddEventSink Then

                ShowData(PROT_ERROR, "Eventsink already defined! (" & key.id & ")")
            End If

            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function


    ''' <summary>
    ''' Replaces the error store with an empty one, then sends OnClear to each error sink.
    ''' </summary>
    Public Sub IPACTwareErrorHandler_Clear() Implements PWID.IPACTwareErrorHandler.Clear
        Dim lngCounter As Integer
        Dim tmpEvent As PWID.IPACTwareErrorhandlerEvents
        Dim processingcallbacks As clsCollection

        m_ErrorCol = New Collection
        processingcallbacks = CType(m_ErrorCallbackCol.Clone, clsCollection)
        For lngCounter = 1 To processingcallbacks.Count
            tmpEvent = CType(processingcallbacks.Item(lngCounter), PWID.IPACTwareErrorhandlerEvents)
            If (tmpEvent Is Nothing) Then Exit For
            tmpEvent.OnClear()
        Next

    End Sub

    Public ReadOnly Property ErrorCount() As Integer Implements PWID.IPACTwareErrorHandler.ErrorCount
        Get
            Return m_ErrorCol.Count
        End Get
    End Property

    ''' <summary>
    ''' A missing id gives Nothing, because the exception is swallowed after the result was preset.
    ''' </summary>
    Private ReadOnly Property IPACTwareErrorHandler_Item(ByVal id As Object) As PWID.IPACTwareErrorDescriptor Implements PWID.IPACTwareErrorHandler.ErrorItem
        Get
            IPACTwareErrorHandler_Item = Nothing
            Try
                IPACTwareErrorHandler_Item = CType(m_ErrorCol.Item(id), PWID.IPACTwareErrorDescriptor)
            Catch ex As System.Exception
            End Try
        End Get
    End Property

    Public ReadOnly Property NewErrorPending() As Boolean Implements PWID.IPACTwareErrorHandler.NewErrorPending
        Get
        End Get
    End Property

    Public Function IPACTwareErrorHandler_RemoveEventSink(ByVal sink As PWID.IPACTwareErrorhandlerEvents) As Boolean Implements PWID.IPACTwareErrorHandler.RemoveEventSink
        Dim key As PWID.IPACTwareDescriptor

        IPACTwareErrorHandler_RemoveEventSink = False
        Try
            TraceIn()
            key = CType(sink, PWID.IPACTwareDescriptor)
            IPACTwareErrorHandler_RemoveEventSink = m_ErrorCallbackCol.Remove(key.id)
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

#End Region


#Region"Interface IPACTwareControlInformation"
    ''' <summary>
    ''' Any change reported by a catalogue node marks the catalogue as changed, which Terminate
    ''' later saves.
    ''' </summary>
    Public Sub OnChange(ByVal descriptor As PWID.IPACTwareDescriptor) Implements PWID.IPACTwareCatalogueNodeEvents.OnChange
        Try
            TraceIn()
            CatalogueChanged = True
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Sub

    Public Sub OnVisible(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal flag As Boolean) Implements PWID.IPACTwareCatalogueNodeEvents.OnVisible
        Try
            TraceIn()
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Sub

#End Region

#Region "Interface IPACTwareLoadAction"

    ''' <summary>
    ''' Only providers that also implement IPACTwareDescriptor are accepted. Others give False
    ''' without any message.
    ''' </summary>
    Function AddActionProvider(ByVal provider As PWID.IPACTwareAsyncActionProvider) As Boolean Implements PWID.IPACTwareLoadAction.AddActionProvider
        AddActionProvider = False
        Try
            TraceIn()
            If (TypeOf provider Is PWID.IPACTwareDescriptor) Then
                AddActionProvider = m_LoadActionCallbackCol.Add(provider)
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Dispose sets the provider collection to Nothing, so IsDisposed is checked first and the
    ''' removal then returns False.
    ''' </summary>
    Function RemoveActionProvider(ByVal provider As PWID.IPACTwareAsyncActionProvider) As Boolean Implements PWID.IPACTwareLoadAction.RemoveActionProvider
        RemoveActionProvider = False
        Try
            TraceIn()
            If Not (Me.IsDisposed) Then
                If (TypeOf provider Is PWID.IPACTwareDescriptor) Then
                    RemoveActionProvider = m_LoadActionCallbackCol.Remove(provider)
                End If
            End If
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Function

#End Region

#Region "Interface IPACTwareUIKernelEvents3 / IPACTwareUIKernelEvents"
    Public Sub OnShowPlantNodeMenu(ByVal seqid As String, ByVal item As PWID.IPACTwareMenuItem) Implements PWID.IPACTwareUIKernelEvents3.OnShowPlantNodeMenu
    End Sub


    ''' <summary>
    ''' Only the project load started by OpenProject or OpenTemplate is handled here, matched by its
    ''' reference id. The project load is ended and OnOpenProject reports the outcome to the action
    ''' sinks. A failed load clears the project name. Selection events are unblocked, which sends
    ''' the catch-up selection, and the transaction opened by the open call is ended.
    ''' </summary>
    Public Sub OnStartAsyncAction(ByVal refid As String, ByVal success As Boolean) Implements IPACTwareUIKernelEvents3.OnStartAsyncAction
        Dim lngCounter As Integer
        Dim processingcallbacks As clsCollection
        Dim actionCallback As IPACTwareActionEvents

        Try
            TraceIn()
            If (refid = m_LoadActionReference) Then
                CType(PWBO.Project, clsProject).EndProjectLoad()
                processingcallbacks = CType(m_CallbackCol.Clone, clsCollection)
                For lngCounter = 1 To processingcallbacks.Count
                    actionCallback = CType(processingcallbacks.Item(lngCounter), IPACTwareActionEvents)
                    If (actionCallback Is Nothing) Then Exit For
                    actionCallback.OnOpenProject(success)
                Next

                If Not (success) Then
                    With CType(PWBO.Project, clsProject)
                        .ProjectName = ""
                    End With
                End If
                PWBOPriv.BlockSelectedProjectNode = False
                Me.DoTransactionEnd(refid, True)
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
            PWBOPriv.BlockSelectedProjectNode = False
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Forwards the call to the scan manager.
    ''' </summary>
    Public Function CancelDiagnosisUpdate() As Boolean Implements IPACTwareDiagnosis.CancelDiagnosisUpdate
        Return m_DiagnosisScanManager.CancelDiagnosisUpdate()
    End Function

    ReadOnly Property IsActive() As Boolean Implements IPACTwareDiagnosis.IsActive
        Get
            Return m_DiagnosisScanManager.IsActive
        End Get
    End Property

    ReadOnly Property PWDiagnosisData() As IPACTwareDiagnosisData Implements IPACTwareDiagnosis.PWDiagnosisData
        Get
            Return m_DiagnosisData
        End Get
    End Property

    Public Event OnDiagnosisUpdate(sender As Object, e As IOnDiagnosisUpdateEventArgs) Implements IPACTwareDiagnosis.OnDiagnosisUpdate
    Public Event OnDiagnosisUpdateFinished(sender As Object, e As IOnDiagnosisUpdateFinishedEventArgs) Implements IPACTwareDiagnosis.OnDiagnosisUpdateFinished
    Public Event OnDiagnosisUpdateCancelled(sender As Object, e As IOnDiagnosisUpdateCancelledEventArgs) Implements IPACTwareDiagnosis.OnDiagnosisUpdateCancelled
    Public Event OnDiagnosisUpdateCycleFinished(sender As Object, e As IOnDiagnosisUpdateCycleFinishedEventArgs) Implements IPACTwareDiagnosis.OnDiagnosisUpdateCycleFinished

    Public Function StartDiagnosisUpdate(ByVal nodes As IPACTwareProjectNodeCollection, ByVal cyclicUpdate As Boolean, ByVal minCycleTime As Integer) As Boolean Implements IPACTwareDiagnosis.StartDiagnosisUpdate
        Return m_DiagnosisScanManager.StartDiagnosisUpdate(nodes, cyclicUpdate, minCycleTime)
    End Function

    ''' <summary>
    ''' Copies the array into a clsProjectNodeCollection in order and forwards it to the scan
    ''' manager. An empty array gives an empty collection.
    ''' </summary>
    Public Function IPACTwareDiagnosis_StartDiagnosisUpdate(ByVal nodes() As IPACTwareProjectNode, ByVal cyclicUpdate As Boolean, ByVal minCycleTime As Integer) As Boolean Implements IPACTwareDiagnosis.StartDiagnosisUpdate
        Dim nodeCollection As clsProjectNodeCollection
        Dim node As IPACTwareProjectNode
        Dim iCount As Integer

        nodeCollection = New clsProjectNodeCollection()

        For iCount = 0 To nodes.Length - 1
            node = nodes(iCount)
            nodeCollection.Add(node)
        Next

        Return m_DiagnosisScanManager.StartDiagnosisUpdate(CType(nodeCollection, IPACTwareProjectNodeCollection), cyclicUpdate, minCycleTime)
    End Function

#Region "IPACTwareDiagnosis2"
    Public Event BeforeStartDiagnosisUpdate(sender As Object, projectNode As IPACTwareProjectNode) Implements IPACTwareDiagnosis2.BeforeStartDiagnosisUpdate

    ''' <summary>
    ''' Each handler re-raises the scan manager's event with the kernel as sender, so subscribers
    ''' see the IPACTwareDiagnosis object they subscribed to.
    ''' </summary>
    Private Sub OnDiagnosisUpdateOfScanManager(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateEventArgs)
        RaiseEvent OnDiagnosisUpdate(Me, e)
    End Sub
    Private Sub OnDiagnosisUpdateFinishedOfScanManager(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateFinishedEventArgs)
        RaiseEvent OnDiagnosisUpdateFinished(Me, e)
    End Sub
    Private Sub OnDiagnosisUpdateCancelledOfScanManager(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCancelledEventArgs)
        RaiseEvent OnDiagnosisUpdateCancelled(Me, e)
    End Sub
    Private Sub OnDiagnosisUpdateCycleFinishedOfScanManager(ByVal sender As Object, ByVal e As IOnDiagnosisUpdateCycleFinishedEventArgs)
        RaiseEvent OnDiagnosisUpdateCycleFinished(Me, e)
    End Sub
    Private Sub BeforeStartDiagnosisUpdateOfScanManager(ByVal sender As Object, ByVal projectNode As IPACTwareProjectNode)
        RaiseEvent BeforeStartDiagnosisUpdate(Me, projectNode)
    End Sub
#End Region

#Region "Implements IDisposable.Dispose"


    ''' <summary>
    ''' When disposing, the scan manager's handlers are detached and the scan manager is disposed.
    ''' The references are cleared only if that succeeds, and otherwise the method returns False.
    ''' Clearing also resets the global references, so this object can no longer be reached through
    ''' them.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim bReturn As Boolean = False

        If (disposing) Then
            ' dispose managed state (managed objects). 
            Try
                If Not (m_DiagnosisScanManager Is Nothing) Then
                    RemoveHandler m_DiagnosisScanManager.OnDiagnosisUpdate, AddressOf OnDiagnosisUpdateOfScanManager
                    RemoveHandler m_DiagnosisScanManager.OnDiagnosisUpdateFinished, AddressOf OnDiagnosisUpdateFinishedOfScanManager
                    RemoveHandler m_DiagnosisScanManager.OnDiagnosisUpdateCycleFinished, AddressOf OnDiagnosisUpdateCycleFinishedOfScanManager
                    RemoveHandler m_DiagnosisScanManager.OnDiagnosisUpdateCancelled, AddressOf OnDiagnosisUpdateCancelledOfScanManager
                    RemoveHandler CType(m_DiagnosisScanManager, IPACTwareDiagnosis2).BeforeStartDiagnosisUpdate, AddressOf BeforeStartDiagnosisUpdateOfScanManager
                    CType(m_DiagnosisScanManager, IDisposable).Dispose()
                End If
                bReturn = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            bReturn = True
        End If

        If (bReturn) Then
            m_LogCallbackCol = Nothing
            m_LogCallbackCol3 = Nothing
            m_LoadActionCallbackCol = Nothing
            m_LogCol = Nothing
            m_ErrorCallbackCol = Nothing
            m_ErrorCol = Nothing
            m_KernelCallbackCol = Nothing
            m_KernelCallbackCol3 = Nothing
            m_Project = Nothing
            m_Plant = Nothing
            m_Clipboard = Nothing
            m_CallbackCol = Nothing
            PWBO = Nothing
            PWBOLog = Nothing
            PWBOError = Nothing
            PWBOInt = Nothing
            PWBOAction = Nothing
            PWBOPriv = Nothing
            m_DOIntCol = Nothing
            m_DOCol = Nothing
            CatalogueInt = Nothing
            m_DiagnosisScanManager = Nothing
        End If

        Return bReturn
    End Function


#End Region


    ''' <summary>
    ''' Signature for queuing ReadNextDeviceCatalogue through BeginInvoke in OnGetCatalogueNodes.
    ''' The argument array there must match it in order: nodes, then cancel.
    ''' </summary>
    Private Delegate Sub DelegateReadNextDeviceCatalogue(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal cancel As Boolean)

    'Constructor
    Public Sub New()
        ' The collections are created before the Try, so they exist even if the rest of the
        ' constructor fails. The globals set below point to the most recently constructed
        ' instance.
        MyBase.New()
        m_LogCallbackCol = New clsCollection
        m_LogCallbackCol3 = New clsCollection
        m_LoadActionCallbackCol = New clsAsyncActionProviderCollection
        m_LogCol = New Collection
        m_ErrorCallbackCol = New clsCollection
        m_ErrorCol = New Collection
        m_KernelCallbackCol = New clsCollection
        m_KernelCallbackCol3 = New clsCollection
        m_CallbackCol = New clsCollection
        Try
            TraceIn()
            'Referenz auf das Globale Objekt
            '----------------------------------
            PWBO = Me
            PWBO3 = Me
            PWBOLog = Me
            PWBOError = Me
            PWBOInt = Me
            PWBOAction = Me
            PWBOPriv = Me
            m_DOIntCol = New clsDOCollection
            m_DOCol = m_DOIntCol
            ' Initialise replaces this empty catalogue again before loading from file.
            CatalogueInt = New clsCatalogueNodeCollection
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Sub

End Class
