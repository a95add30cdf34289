Public Class clsProjectNode
    Inherits PWUtil4.clsPWBase

    Implements PWID.IPACTwareProjectNode, PWID.IPACTwareProjectNodeInt, PWID.IPACTwareProjectNodeTopology, PWID.IPACTwareControlInformation, PWID.IPACTwarePersistentData, PWID.IPACTwarePersistentDataInfo, PWID.IPACTwareProjectNode3, Interop.PWDOSTAHelper40.ISTAHelperCallback, PWID.IPACTwareProjectNodeDiagnosis, PWID.IPACTwareProjectNodeDiagnosisFdt, PWID.IPACTwareProjectNodeDiagnosis2

    ''' <summary>
    ''' Version tag written into every dataset by CreatePersistentDataSet. Data read back with a
    ''' Version that compares lower as a string makes the constructor set
    ''' PWDOInt.DisableMemoryManagementForLoad, and makes GarbageCollectDeleteNodeDtm rewrite the
    ''' dataset before unloading.
    ''' </summary>
    Private Const CAKTVERSION As String = "2"

    ''' <summary>
    ''' Control identifiers that GetUserInterfaceProgId hands back, chosen by the requested user
    ''' interface type and its typinfo string.
    ''' </summary>
    Private Const CCTRL_PROPERTIES As String = "ctrlProperties" 'no (X) forms
    Private Const CCTRL_PARAMETER As String = "ctrlParameter"
    Private Const CCTRL_CHANNELPARAMETER As String = "ctrlChannelParameter"
    Private Const CCTRL_SCANLIST As String = "ctrlScanList"
    Private Const CCTRL_SHOWHIDECHANNEL As String = "clsShowHideChannel"
    Private Const CCTRL_PARAMETERFDTCONNECTOR As String = "ctrlFDTConnectorParameter"

    ''' <summary>
    ''' English fallback texts for the diagnosis states. They are the initial values of the m_*Text
    ''' fields and the defaults passed to MainLanguage.GetString in SetLanguageDiagnosisState when
    ''' no translation exists.
    ''' </summary>
    Private Const CSTATE_ACTIVE As String = "Ok"
    Private Const CSTATE_FAILURE As String = "Failure"
    Private Const CSTATE_NOT_SUPPORTED As String = "Not supported"
    Private Const CSTATE_MAINTENANCE_REQUIRED As String = "Maintenance required"
    Private Const CSTATE_OUT_OF_SPEC As String = "Out of specification"
    Private Const CSTATE_CHECK_FUNCTION As String = "Check function"
    Private Const CSTATE_PASSIVE As String = "Passive"


    ''' <summary>
    ''' Set once the constructor has registered the node and cleared again by Dispose; GetData
    ''' returns an empty string while it is False.
    ''' </summary>
    Private m_Initialised As Boolean
    ''' <summary>
    ''' Sinks for connect, disconnect, upload and download events. Entries are keyed by the sink's
    ''' descriptor id and may implement the older or the newer event interface, which the DoOn*
    ''' methods tell apart.
    ''' </summary>
    Private m_CallbackIntCol As PWUtil4.clsCollection
    ''' <summary>
    ''' Sinks for change state, online state, caption, icon and transaction events, keyed by
    ''' descriptor id.
    ''' </summary>
    Private m_CallbackCol As PWUtil4.clsCollection
    ''' <summary>
    ''' Sinks for tagname, address, device change state and project node state events, keyed by
    ''' descriptor id.
    ''' </summary>
    Private m_CallbackCol3 As PWUtil4.clsCollection
    ''' <summary>
    ''' Opaque strings that other components store on this node through SetPersistentData, keyed by
    ''' their descriptor id. They are saved and reloaded as numbered DataIdN / DataN pairs.
    ''' </summary>
    Private m_PersDataCol As PWUtil4.clsCollection

    ''' <summary>
    ''' Current change state reported to sinks. The ChangeState setter forces it to
    ''' PERSISTENTMODIFIED while the comment or persistent data flags are set.
    ''' </summary>
    Private m_ChangeState As PWID.PACTwareEnumNodeChangeState
    ''' <summary>
    ''' Device change state as last set while the DTM is loaded; m_LastDeviceChangeState holds the
    ''' same value and is the one saved and returned while unloaded.
    ''' </summary>
    Private m_DeviceChangeState As PWID.PACTwareEnumDeviceChangeState

    ''' <summary>
    ''' Child nodes; for a device these are its channels. UpdateDynamicChannelVisibleState, the
    ''' unload checks and UpdateOnlineState walk this collection.
    ''' </summary>
    Private m_ChildCol As PWID.IPACTwareProjectNodeCollection
    ''' <summary>
    ''' Holds the current parent as its only entry: the constructor adds it and MoveNode swaps it,
    ''' so code throughout reads Item(1).
    ''' </summary>
    Private m_ParentsCol As PWID.IPACTwareProjectNodeCollection
    Private m_ParentNode As PWID.IPACTwareProjectNode
    Private m_Icon As System.Drawing.Icon
    Private m_language As String
    Private m_CatalogueNode As PWID.IPACTwareCatalogueNode

    ''' <summary>
    ''' Live DTM wrapper; Nothing until the first load and again after an unload or delete. Most
    ''' readers copy it to a local first, because another thread may replace it.
    ''' </summary>
    Private m_DtmWrapper As clsFdtDtm
    ''' <summary>
    ''' Wrapper handed over for unloading by GarbageCollectDeleteNodeDtm; while it is set, no
    ''' further unload is started. CallbackDtmWrapper_DtmDeleted(True) clears it, and so does a
    ''' refused unload.
    ''' </summary>
    Private m_DtmWrapperGarbageCollect As clsFdtDtm
    ''' <summary>
    ''' Guards m_GarbageCollectionBlockedCount and every swap between m_DtmWrapper and
    ''' m_DtmWrapperGarbageCollect.
    ''' </summary>
    Private m_DtmWrapperLock As New Object

    ''' <summary>
    ''' Identifier of this node within the project, returned as IPACTwareDescriptor_id and passed to
    ''' sinks and to the FDT container.
    ''' </summary>
    Private m_SystemTag As String
    ''' <summary>
    ''' Per-node worker synchronizer, created lazily by Synchronizer in multi-thread mode and handed
    ''' to PWDOInt for disposal when the DTM is deleted or the node disposed.
    ''' </summary>
    Private m_Synchronizer As clsSynchronizer

    Private m_CreationDate As DateTime
    Private m_ChangeDate As DateTime
    Private m_Comment As String
    ''' <summary>
    ''' Set for new or pasted nodes and by any modified change state; cleared only by GetData(True)
    ''' or by loading saved project data. While set, ChangeState reports PERSISTENTMODIFIED and an
    ''' unload rewrites the dataset.
    ''' </summary>
    Private m_PersistentDataChanged As Boolean
    Private m_CommentChanged As Boolean
    ''' <summary>
    ''' Channel name under which the DTM sits in its parent; passed to InstantiateDtm and updated by
    ''' MoveNode to the new channel's caption.
    ''' </summary>
    Private m_Channel As String
    ''' <summary>
    ''' Caption, tagname and address cached from the wrapper or from the saved dataset, so the
    ''' matching properties can answer while no DTM is loaded.
    ''' </summary>
    Private m_LastCaption As String
    Private m_LastTagname As String
    Private m_LastAddress As String
    ''' <summary>
    ''' Online state remembered while unloaded. When it is CONNECTEDOFFLINE, LoadDTMWrapper connects
    ''' the DTM right after loading it.
    ''' </summary>
    Private m_LastConnectState As PWID.PACTwareEnumNodeOnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
    Private m_LastDeviceChangeState As PWID.PACTwareEnumDeviceChangeState = PWID.PACTwareEnumDeviceChangeState.ID_DSTATE_UNCHANGED
    ''' <summary>
    ''' True only while a wrapper with an instantiated DTM is in place. InstantiateDTMWrapper sets
    ''' it early and then replaces it with the actual load result.
    ''' </summary>
    Private m_Loaded As Boolean
    ''' <summary>
    ''' Set after a failed load. LoadDTMWrapper then returns False at once without retrying, and the
    ''' node name is shown with a "[LOAD ERROR] " prefix.
    ''' </summary>
    Private m_LoadErrorFlag As Boolean
    ''' <summary>
    ''' Path of the temporary file holding the node's dataset; an empty string means no saved data
    ''' exists, which blocks an unload.
    ''' </summary>
    Private m_PersistentDataFile As String = ""
    ''' <summary>
    ''' Dataset format read from DatasetId / DatasetDescription, or taken from the catalogue node
    ''' when the DTM data is saved.
    ''' </summary>
    Private m_PersistentDatasetFormat As PWID.IPACTwareDatasetFormat
    Private m_PropertyWindowId As String
    ''' <summary>
    ''' Non-NONE while the node was created from clipboard data. Dates and channel are then not
    ''' taken from the data, and after the first instantiation the flag resets to NONE and the
    ''' temporary file is deleted.
    ''' </summary>
    Private m_ClipboardFlag As clsPWDO.CLIPBOARDFLAG
    ''' <summary>
    ''' Number of callers currently using the wrapper; GarbageCollectDeleteNodeDtm refuses to unload
    ''' while it is above zero. Every increment is paired with a decrement in a Finally, except the
    ''' block a child places on its parent device in DeleteDTMWrapper, which the child's Dispose
    ''' releases.
    ''' </summary>
    Private m_GarbageCollectionBlockedCount As Long
    ''' <summary>
    ''' True once the DTM has been instantiated under its parent, or when loading saved project
    ''' data. While it is True, parameter changes are forwarded to the owning device DTM.
    ''' </summary>
    Private m_ChildConnectedWithParent As Boolean
    ''' <summary>
    ''' Version read from the loaded dataset, "0" when absent, and CAKTVERSION for new nodes or
    ''' after every save.
    ''' </summary>
    Private m_DataVersion As String = ""
    ''' <summary>
    ''' Counter raised and lowered with Interlocked by SetDeleteBlocked / ResetDeleteBlocked;
    ''' DeleteProjectNode returns False while it is above zero.
    ''' </summary>
    Private m_DeleteBlocked As Integer = 0

#Region "Diagnosis"
    ''' <summary>
    ''' Diagnosis state set from outside through State; it selects the icon and text returned by
    ''' DiagnosisIcon and StateText.
    ''' </summary>
    Private m_DiagnosisState As PWID.PACTwareEnumProjectNodeDiagnosisState = PWID.PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED
    Private m_DiagnosisTimeStamp As Date
    ''' <summary>
    ''' Kind of source the diagnosis kernel came from. It stays NOT_AVAILABLE when
    ''' InitializeDiagnosisKernel finds none.
    ''' </summary>
    Private m_DiagnosisSource As PWID.PACTwareEnumProjectNodeDiagnosisSource = PWID.PACTwareEnumProjectNodeDiagnosisSource.NOT_AVAILABLE
    Private m_DiagnosisKernel As PWID.IPACTwareDiagnosisKernel = Nothing
    ''' <summary>
    ''' Marks that the kernel lookup has already run. It is set before the lookup, so a lookup that
    ''' found nothing is not repeated.
    ''' </summary>
    Private m_DiagnosisKernelInitialized As Boolean = False

    ''' <summary>
    ''' Localized state texts, initialised to the English constants and replaced by
    ''' SetLanguageDiagnosisState.
    ''' </summary>
    Private m_ActiveText As String = CSTATE_ACTIVE
    Private m_FailureText As String = CSTATE_FAILURE
    Private m_NotSupportedText As String = CSTATE_NOT_SUPPORTED
    Private m_MaintenanceRequiredText As String = CSTATE_MAINTENANCE_REQUIRED
    Private m_OutOfSpecText As String = CSTATE_OUT_OF_SPEC
    Private m_CheckFunctionText As String = CSTATE_CHECK_FUNCTION
    Private m_PassiveText As String = CSTATE_PASSIVE
#End Region

    ''' <summary>
    ''' Identifier of the single function invocation that may run at a time; empty when none is
    ''' active. Download and Upload refuse to start while it is set.
    ''' </summary>
    Private m_InvokedFunctionId As String = ""
    ''' <summary>
    ''' Serialises the check-and-set of m_InvokedFunctionId in DoInvokeFunction.
    ''' </summary>
    Private m_InvokedFunctionLockObject As New Object
    Private m_SortKey As String = ""
    ''' <summary>
    ''' Device name shown for the node, starting as the catalogue name and replaced whenever the DTM
    ''' reports a new one.
    ''' </summary>
    Private m_DeviceName As String = ""

    ''' <summary>
    ''' Builds the node either from scratch (empty persistentdata) or from a saved or pasted
    ''' dataset. The whole data string is first copied to a temporary file for the later DTM
    ''' instantiation, then its node fields and per-client datasets are parsed here. No DTM is
    ''' loaded by the constructor.
    ''' </summary>
    Friend Sub New(ByVal oParentNode As PWID.IPACTwareProjectNode, ByVal catnode As PWID.IPACTwareCatalogueNode, ByVal systemtag As String, ByVal channel As String, ByVal persistentdata As String, ByVal clipboardflag As clsPWDO.CLIPBOARDFLAG)
        Dim tmppersistentdatasetformatid As String = ""
        Dim temppersistentdatasetdescription As String = ""

        Dim tmpDataId As String = ""
        Dim tmpData As String = ""
        Dim tmpIntState As Integer = 0

        ' A node starts as new and modified, so it will be saved; reading project data below
        ' switches it to PERSISTENTLOADED.
        m_Loaded = False

        m_Comment = ""
        m_CreationDate = Now()
        m_ChangeDate = Now()
        m_ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
        m_PersistentDataChanged = True

        m_CallbackIntCol = New PWUtil4.clsCollection
        m_CallbackCol = New PWUtil4.clsCollection
        m_CallbackCol3 = New PWUtil4.clsCollection
        m_PersDataCol = New PWUtil4.clsCollection
        ' The child collection stays empty here; children register themselves through OnAddChild.
        m_ChildCol = New clsProjectNodeCollection

        m_Channel = channel

        ' Stores the complete data string in a temporary file, so InstantiateDTMWrapper and
        ' DevicePersistentData can later read the DTM stream from it. For an empty string no file
        ' is created.
        SavePersistentData(persistentdata)
        m_ClipboardFlag = clipboardflag

        m_DeviceName = catnode.Name

        m_ParentsCol = New clsProjectNodeCollection
        ' A top-level node has no parent entry, and ParentNode2 then reports PWDO instead.
        If Not oParentNode Is Nothing Then
            CType(m_ParentsCol, clsProjectNodeCollection).Add(oParentNode)
        End If

        m_ParentNode = oParentNode
        m_SystemTag = systemtag

        m_CatalogueNode = catnode

        ' Channel visibility is handled dynamically only when the catalogue node's DTM behavior
        ' marks the initial channel visibility as Dynamic; see UpdateDynamicChannelVisibleState.
        m_DynamicVisible = CType(catnode, clsCatalogueNode).DtmBehavior.ChannelInitialVisible = enumYesNoDynamic.Dynamic

        ' Registers the node with PWDB; Dispose removes it again.
        modGlobalVariables.PWDB.AddPersistentObject(Me)

        m_Initialised = True

        ' Caption shown before any DTM is loaded; overwritten below by a saved Caption value.
        m_LastCaption = catnode.Name

        m_LoadErrorFlag = False
        If persistentdata <> "" Then
            Using tmpstream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(persistentdata))
                Using reader = New PWUtil4.Resources.PWDataReader(tmpstream, True)
                    If reader.IsValid() Then
                        ' Only a real project load restores channel and dates and marks the node
                        ' unchanged. Pasted data keeps the fresh dates and the modified state, so
                        ' the copy is saved as a new node.
                        If clipboardflag = clsPWDO.CLIPBOARDFLAG.NONE Then
                            reader.GetValue("Channel", m_Channel, "")
                            reader.GetValue("CreationDate", m_CreationDate, Now())
                            reader.GetValue("ChangeDate", m_ChangeDate, Now())
                            m_ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED
                            m_PersistentDataChanged = False
                        End If

                        ' A dataset without a Version key counts as "0", which is below the
                        ' current "2".
                        reader.GetValue("Version", m_DataVersion, "0")

                        ' String comparison, so "0" and "1" both select this branch, and the
                        ' global load-time memory management is switched off for such data.
                        If m_DataVersion < "2" Then
                            PWDOInt.DisableMemoryManagementForLoad = True
                        End If

                        reader.GetValue("Comment", m_Comment, "")
                        reader.GetValue("Caption", m_LastCaption, "")
                        reader.GetValue("Tagname", m_LastTagname, "")
                        reader.GetValue("Address", m_LastAddress, "")
                        ' The enum is stored as an Integer, and 0 is used when the key is missing.
                        reader.GetValue("DeviceChangeState", tmpIntState, 0, True)
                        m_LastDeviceChangeState = CType(tmpIntState, PWID.PACTwareEnumDeviceChangeState)

                        m_PersistentDatasetFormat = Nothing
                        ' The dataset format is rebuilt only when a DatasetId was saved; otherwise
                        ' DataSetFormat returns Nothing until the next save.
                        reader.GetValue("DatasetId", tmppersistentdatasetformatid, "")
                        If tmppersistentdatasetformatid <> "" Then
                            reader.GetValue("DatasetDescription", temppersistentdatasetdescription, "")
                            m_PersistentDatasetFormat = New clsDatasetFormat(True, tmppersistentdatasetformatid, temppersistentdatasetdescription)
                        End If

                        SyncLock m_PersDataCol.SyncRoot
                            Dim dataid As Integer = 1

                            ' Reads DataId1/Data1, DataId2/Data2 and so on until the first missing
                            ' or empty DataId. For example, with DataId1 and DataId2 present and
                            ' DataId3 absent, two datasets are added, and any pair after a gap is
                            ' never read.
                            Do
                                reader.GetValue("DataId" + Trim(Str(dataid)), tmpDataId, "")
                                If tmpDataId <> "" Then
                                    reader.GetValue("Data" + Trim(Str(dataid)), tmpData, "")
                                    m_PersDataCol.Add(New clsDataSet(tmpDataId, tmpData), tmpDataId)
                                    dataid += 1
                                End If
                            Loop Until tmpDataId = ""
                        End SyncLock
                    End If
                End Using
                tmpstream.Close()
            End Using

            ' Saved project data means the DTM was already attached to its parent, while pasted
            ' data waits for InstantiateDTMWrapper to set this.
            If clipboardflag = clsPWDO.CLIPBOARDFLAG.NONE Then
                m_ChildConnectedWithParent = True
            End If
        Else
            ' A brand-new node is treated as current, so its version alone never forces a dataset
            ' rewrite.
            m_DataVersion = CAKTVERSION
        End If

        ' Loads the localized diagnosis texts once at creation; SetLanguage refreshes them later.
        SetLanguageDiagnosisState()
    End Sub

    ''' <summary>
    ''' Serialises the node fields, the per-client datasets and, when a DTM is loaded, the DTM's own
    ''' saved bytes and dataset format into one string. The result also replaces the temporary file
    ''' and marks the data as current version. Called by GetData while loaded and by
    ''' GarbageCollectDeleteNodeDtm just before an unload.
    ''' </summary>
    Private Function CreatePersistentDataSet() As String
        Dim dataset As clsDataSet
        Dim cnt As Integer
        Dim tmpPersistentData As String

        Using memstream As New System.IO.MemoryStream
            Using tmpwriter As New PWUtil4.Resources.PWDataWriter(memstream, "NODE", CAKTVERSION)

                ' The keys written here are the ones the constructor, InstantiateDTMWrapper and
                ' DevicePersistentData read back; renaming one breaks reloading of saved projects.
                tmpwriter.AddData("NodeType", "NODE")
                tmpwriter.AddData("Version", CAKTVERSION)
                tmpwriter.AddData("Vendor", m_CatalogueNode.Vendor)
                tmpwriter.AddData("Name", m_CatalogueNode.Name)
                tmpwriter.AddData("Id", CType(Me, PWID.IPACTwareDescriptor).id)
                tmpwriter.AddData("Classname", CType(m_CatalogueNode, clsCatalogueNode).Classname)
                tmpwriter.AddData("ChangeDate", m_ChangeDate)
                tmpwriter.AddData("CreationDate", m_CreationDate)
                tmpwriter.AddData("Comment", m_Comment)
                tmpwriter.AddData("Channel", m_Channel)
                tmpwriter.AddData("Caption", m_LastCaption)
                tmpwriter.AddData("Tagname", m_LastTagname)
                tmpwriter.AddData("Address", m_LastAddress)
                tmpwriter.AddData("DeviceChangeState", CInt(m_LastDeviceChangeState))
                SyncLock m_PersDataCol.SyncRoot
                    ' Renumbers the entries from 1 by position, so the keys stay contiguous as the
                    ' constructor's read loop requires; three datasets become DataId1 to DataId3.
                    For cnt = 1 To m_PersDataCol.Count
                        dataset = CType(m_PersDataCol.Item(cnt), clsDataSet)
                        tmpwriter.AddData("DataId" + Trim(Str(cnt)), dataset.Key)
                        tmpwriter.AddData("Data" + Trim(Str(cnt)), dataset.Data)

                    Next
                End SyncLock

                ' Takes one snapshot of the wrapper under the lock and blocks unloading until the
                ' Finally below, so the wrapper cannot be handed to the garbage collector while
                ' the DTM is saving.
                Dim tmpDtmWrapper As clsFdtDtm = Nothing
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount += 1
                    tmpDtmWrapper = m_DtmWrapper
                End SyncLock
                Try
                    ' Without a loaded wrapper and factory, neither DtmDataStream nor DatasetId is
                    ' written, so the dataset then carries only node data.
                    If Not tmpDtmWrapper Is Nothing AndAlso Not tmpDtmWrapper.FdtDtmFactory Is Nothing Then
                        Dim dtmData As Byte() = Nothing
                        ' Asks the DTM for its persistent bytes. When it returns Nothing, the key
                        ' is omitted and a later InstantiateDtm receives no DTM data.
                        dtmData = modFdtCall.SaveRequest(Me, tmpDtmWrapper, "") 'Dtm Security Problem

                        If Not dtmData Is Nothing Then
                            tmpwriter.AddData("DtmDataStream", dtmData)
                        End If
                        ' The format is refreshed from the catalogue node each time DTM data is
                        ' saved, so DataSetFormat reflects the format of the last save.
                        m_PersistentDatasetFormat = Nothing
                        If Not m_CatalogueNode Is Nothing AndAlso TypeOf m_CatalogueNode Is PWID.IPACTwareCatalogueNodeInfo Then
                            m_PersistentDatasetFormat = CType(m_CatalogueNode, PWID.IPACTwareCatalogueNodeInfo).CurrentDatasetFormat
                        End If
                        If Not m_PersistentDatasetFormat Is Nothing Then
                            tmpwriter.AddData("DatasetId", m_PersistentDatasetFormat.Id)
                            tmpwriter.AddData("DatasetDescription", m_PersistentDatasetFormat.Description)
                        End If
                    End If
                Catch ex As Exception
                    Throw ex
                Finally
                    SyncLock m_DtmWrapperLock
                        m_GarbageCollectionBlockedCount -= 1
                    End SyncLock
                End Try
                tmpwriter.Close()
            End Using
            ' Encoded as UTF-8 here and decoded with UTF-8 by the readers, so both sides must keep
            ' the same encoding.
            tmpPersistentData = System.Text.Encoding.UTF8.GetString(memstream.ToArray)
        End Using

        m_DataVersion = CAKTVERSION
        ' Replaces the previous temporary file with the new dataset, which also gives the node a
        ' file for GarbageCollectDeleteNodeDtm to require.
        SavePersistentData(tmpPersistentData)
        Return tmpPersistentData
    End Function

    ''' <summary>
    ''' Returns the whole content of the temporary dataset file, or an empty string when no file
    ''' exists; the public overload with a descriptor returns a single per-client dataset instead.
    ''' </summary>
    Private Function GetPersistentData() As String
        Dim tmpPersistentData As String = ""

        If System.IO.File.Exists(m_PersistentDataFile) Then
            Using Fstream As System.IO.StreamReader = System.IO.File.OpenText(m_PersistentDataFile)
                tmpPersistentData = Fstream.ReadToEnd
                Fstream.Close()
            End Using
        End If

        GetPersistentData = tmpPersistentData
    End Function

    ''' <summary>
    ''' Deletes the temporary file if present. A failed delete is only shown, and the path is still
    ''' cleared, so the node then behaves as if it had no saved data.
    ''' </summary>
    Private Sub KillPersistentData()
        If m_PersistentDataFile <> "" Then
            Try
                If System.IO.File.Exists(m_PersistentDataFile) Then
                    System.IO.File.Delete(m_PersistentDataFile)
                End If
            Catch ex As Exception
                ShowExeption(ex)
            End Try
            m_PersistentDataFile = ""
        End If
    End Sub

    ''' <summary>
    ''' Always removes the previous file first, then writes the new data into a fresh temporary
    ''' file. An empty string therefore leaves the node with no file at all, and errors are shown
    ''' rather than thrown.
    ''' </summary>
    Private Sub SavePersistentData(ByVal persistentdata As String)
        Try
            TraceIn()

            KillPersistentData()

            If persistentdata <> "" Then
                m_PersistentDataFile = System.IO.Path.GetTempFileName
                Using Fstream As System.IO.StreamWriter = System.IO.File.CreateText(m_PersistentDataFile)
                    Fstream.Write(persistentdata)
                    Fstream.Close()
                End Using
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Connects the loaded DTM if it is not yet connected and reports the attempt to the internal
    ''' sinks. It returns True also when the DTM was already connected, in which case no event is
    ''' raised, and False when no wrapper exists.
    ''' </summary>
    Private Function PerformConnect() As Boolean
        Dim tmpDtmWrapper As clsFdtDtm = Nothing 'Security Problem with DtmWrapper (ByVAl)
        Dim tmpConnectFlag As Boolean = False

        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
            tmpDtmWrapper = m_DtmWrapper
        End SyncLock

        Try
            If tmpDtmWrapper IsNot Nothing Then
                If Not tmpDtmWrapper.Connected Then
                    tmpConnectFlag = tmpDtmWrapper.Connect
                    DoOnConnect(tmpConnectFlag)

                    If tmpConnectFlag Then
                        ' The online state is pushed to sinks only after a successful connect; a
                        ' failed attempt is reported only through DoOnConnect.
                        UpdateOnlineState()
                    End If
                Else
                    tmpConnectFlag = True
                End If

            End If


        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

        PerformConnect = tmpConnectFlag
    End Function


    ''' <summary>
    ''' Ensures a loaded DTM and returns whether one is loaded. Instantiation is attempted at most
    ''' once: after a failure m_LoadErrorFlag makes every later call return False. The attempt runs
    ''' on the node's synchronizer thread when that is another thread, otherwise on the GUI thread,
    ''' either directly, through the STA helper or through PWDOInt.GuiThreadInvoke.
    ''' </summary>
    Private Function LoadDTMWrapper(ByVal beforedeletepermanent As Boolean) As Boolean
        Dim connectstate As Boolean

        If Not m_Loaded And Not m_LoadErrorFlag Then
            Dim tmpSync = Me.Synchronizer
            If tmpSync IsNot Nothing Then
                ' When the caller already runs on the node's synchronizer thread, dispatching to
                ' it is skipped and the load runs directly.
                If tmpSync.Thread Is System.Threading.Thread.CurrentThread Then
                    tmpSync = Nothing 'Thread is syncronized
                End If
            End If

            ' Instantiation only happens while PWDOInt.OnCreationState is True; otherwise m_Loaded
            ' stays False and the code below records a load error.
            If PWDOInt.OnCreationState Then
                ' The DTM is reconnected on load only when the node was remembered as connected
                ' offline.
                connectstate = (m_LastConnectState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE)
                If tmpSync Is Nothing Then
                    If Not PWDOInt.Thread Is System.Threading.Thread.CurrentThread Then
                        'Mehrere Threads + MDI/SDI Anwendungen

                        'MDI/SDI Anwendungen
                        Dim execstate = FDTCallActive
                        If execstate Then
                            Dim tmpStaHelper As Interop.PWDOSTAHelper40.ISTAHelper
                            tmpStaHelper = PWDOInt.StaHelper
                            If Not tmpStaHelper Is Nothing Then
                                ' The STA helper calls back into DoCallback with connectstate as
                                ' its only data; that path always passes False for
                                ' beforedeletepermanent.
                                tmpStaHelper.GUIThreadInvoke(Me, CType(connectstate, Object), Nothing)
                            Else
                                ' Without a helper object the load falls through to the direct GUI
                                ' thread invoke below.
                                execstate = False
                            End If
                        End If
                        If Not execstate Then
                            PWDOInt.GuiThreadInvoke(New InstantiateDtmWrapperDelegate(AddressOf InstantiateDTMWrapper), connectstate, beforedeletepermanent)
                        End If
                    Else
                        'Mehrere Threads MDI/SDI Anwendungen
                        Me.InstantiateDTMWrapper(connectstate, beforedeletepermanent)
                    End If
                Else
                    tmpSync.Invoke(New InstantiateDtmWrapperDelegate(AddressOf Me.InstantiateDTMWrapper), connectstate, beforedeletepermanent)
                End If
            End If
            ' The result is whatever InstantiateDTMWrapper left in m_Loaded, including when the
            ' work ran on another thread.
            LoadDTMWrapper = m_Loaded

            If Not m_Loaded Then
                'Nothing found
                ShowData(PROT_ERROR, "Load Error: " + m_SystemTag, Me)
                ' Logs the failure once and blocks further attempts; the caption then carries the
                ' "[LOAD ERROR] " prefix.
                m_LoadErrorFlag = True
            Else
                ' A DTM that is loaded only so that it can be deleted permanently skips the
                ' parameter refresh.
                If Not beforedeletepermanent Then
                    m_DtmWrapper.TriggerParameterVariables(True, True)
                End If
                ' Puts the freshly loaded node on PWDOInt's node stack; Dispose and
                ' CallbackDtmWrapper_DtmDeleted(False) take it off again.
                PWDOInt.StackAddNode(Me)
            End If

        ElseIf m_Loaded Then
            LoadDTMWrapper = True
        Else
            LoadDTMWrapper = False
        End If
    End Function

    ''' <summary>
    ''' Creates the wrapper, reads the saved DTM bytes from the temporary file, instantiates the DTM
    ''' under its parent and channel, and then optionally connects it. It is reached through
    ''' LoadDTMWrapper's delegate, through the STA helper callback DoCallback or directly. Any
    ''' exception is shown and leaves m_Loaded False; the wait cursor set at the start is restored
    ''' in every case.
    ''' </summary>
    Public Sub InstantiateDTMWrapper(ByVal connectflag As Boolean, ByVal beforedeletepermanent As Boolean)
        Dim Loadflag As Boolean = False
        Dim Oldcursor As System.Windows.Forms.Cursor = PWDOInt.SetCursor(System.Windows.Forms.Cursors.WaitCursor)

        Try
            TraceIn()
            'Security Problem can't perform GarbageCollection

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock
            Try
                Dim DtmData As Byte() = Nothing
                Dim HasDtmStream As Boolean = False

                m_DtmWrapper = New clsFdtDtm(CType(m_CatalogueNode, clsCatalogueNode), Me, m_SystemTag) 'Security Problem with DtmWrapper

                ' m_Loaded is True during InstantiateDtm, so properties and callbacks that run
                ' meanwhile read from the new wrapper; it is replaced by the real result after the
                ' call.
                m_Loaded = True

                If m_PersistentDataFile <> "" Then
                    Using tmpstream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(GetPersistentData))
                        Using reader = New PWUtil4.Resources.PWDataReader(tmpstream, True)
                            ' The DtmDataStream key is preferred; the older DtmData key is read
                            ' only when it is missing. HasDtmStream tells InstantiateDtm which
                            ' form it received.
                            HasDtmStream = reader.GetValue("DtmDataStream", DtmData)
                            If Not HasDtmStream Then
                                reader.GetValue("DtmData", DtmData)
                            End If
                            tmpstream.Close()
                        End Using
                    End Using
                End If

                Loadflag = m_DtmWrapper.InstantiateDtm(m_ParentNode, m_Channel, DtmData, HasDtmStream, m_ClipboardFlag, beforedeletepermanent)
                m_ChildConnectedWithParent = True

                ' After the first instantiation a pasted node becomes an ordinary one: its data
                ' now lives in the DTM, the temporary file is dropped, and the next save rebuilds
                ' it.
                If m_ClipboardFlag <> clsPWDO.CLIPBOARDFLAG.NONE Then
                    m_ClipboardFlag = clsPWDO.CLIPBOARDFLAG.NONE
                    KillPersistentData()
                End If

                If Loadflag Then
                    'Set the new Caption from Dtm
                    CType(m_CatalogueNode, clsCatalogueNode).SetUploadDownloadFlag(m_DtmWrapper.UploadDownloadSupported)
                    ' Only a DTM started without saved data supplies the caption; a restored node
                    ' keeps the caption it was saved with.
                    If DtmData Is Nothing Then
                        m_LastCaption = m_DtmWrapper.Caption
                    End If

                    ' Sends the current caption to the event sinks so the tree shows the loaded
                    ' state.
                    CallbackDtmWrapper_OnCaption(CType(Me, PWID.IPACTwareProjectNode).Caption)
                End If
                m_Loaded = Loadflag

                'Character Safe
                If m_Loaded And connectflag Then
                    PerformConnect()
                End If
            Catch ex As Exception
                Throw ex
            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
            m_Loaded = False
        End Try
        PWDOInt.SetCursor(Oldcursor)
    End Sub

    ''' <summary>
    ''' Asks the loaded DTM to prepare for deletion and returns its answer. During the request the
    ''' owning device node (the parent, or the parent's parent when the parent is a channel) is
    ''' blocked against unloading. On success that block stays in place until this node's Dispose
    ''' releases it; on failure it is released here.
    ''' </summary>
    Private Function DeleteDTMWrapper(ByVal deletepermanent As Boolean) As Boolean
        Dim Oldcursor As System.Windows.Forms.Cursor = PWDOInt.SetCursor(System.Windows.Forms.Cursors.WaitCursor)
        Dim Retvalue As Boolean = False

        Try
            TraceIn()

            'Security Problem (Cast from object interface to project node
            'On changing the nodetype of a node the parent node get informed via OnAddChild Parent.ParentNode is the parent of the parent
            'Tricky due the OnAddChild ReadOut the TypeS of Source and Destination Dtm

            'Only childs of hosted Dtms get copied this way normal Project Strukture should not be affected
            Dim tmpNode As PWID.IPACTwareProjectNode = m_ParentNode

            ' For a child under a channel node, the device node that owns the channel is the one
            ' to block.
            If TypeOf m_ParentNode Is clsProjectNodeChannel Then
                If Not m_ParentNode Is Nothing AndAlso
                    Not m_ParentNode.Parents Is Nothing AndAlso m_ParentNode.Parents.Count > 0 Then
                    tmpNode = m_ParentNode.Parents.Item(1)
                End If
            End If
            'Security Problem possible reference to another assembly
            'This should be avoided Hooks can be used
            Dim tmpdtmwrapper As clsFdtDtm = Nothing


            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
                tmpdtmwrapper = m_DtmWrapper
            End SyncLock

            Try
                If tmpdtmwrapper IsNot Nothing Then
                    ' Only device nodes of this class can be blocked; for any other parent type
                    ' nothing is blocked and nothing is released later.
                    If TypeOf tmpNode Is clsProjectNode Then
                        CType(tmpNode, clsProjectNode).GarbageCollectionBlocked = True
                    Else
                        tmpNode = Nothing
                    End If
                    Try
                        Retvalue = tmpdtmwrapper.PrepareToDelete(deletepermanent, False)
                    Catch ex As Exception
                        Throw ex
                    Finally
                        ' On success the parent stays blocked; Dispose of this node sets
                        ' GarbageCollectionBlocked back to False on the same parent.
                        If Retvalue = False Then
                            If Not tmpNode Is Nothing Then
                                CType(tmpNode, clsProjectNode).GarbageCollectionBlocked = False
                            End If
                        End If
                    End Try
                End If
            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try
        PWDOInt.SetCursor(Oldcursor)
        Return Retvalue
    End Function

    ' initialize the DiagnosisKernel if possible
    Private Sub InitializeDiagnosisKernel()
        ' The first found source wins, in this order: a device-specific component matched by
        ' ProgId, an FDT component for DTMs with single device data access, then a protocol
        ' component matched through the channel. If none is found, the kernel stays Nothing and
        ' the source stays NOT_AVAILABLE.
        If (Not m_DiagnosisKernelInitialized) Then
            m_DiagnosisKernelInitialized = True
            ' check if device or DTM supports a device specific scan component
            m_DiagnosisKernel = GetDeviceScanComponent()
            If (Not m_DiagnosisKernel Is Nothing) Then
                m_DiagnosisSource = PWID.PACTwareEnumProjectNodeDiagnosisSource.Device
                Return
            End If
            ' check if DTM supports a FDT specific scan component
            m_DiagnosisKernel = GetFdtScanComponent()
            If (Not m_DiagnosisKernel Is Nothing) Then
                m_DiagnosisSource = PWID.PACTwareEnumProjectNodeDiagnosisSource.IDTM_SINGLE_DEVICE_DATA_ACCESS
                Return
            End If
            ' check if device supports the HART / PROFIBUS diagnosis
            m_DiagnosisKernel = GetProtocolScanComponent()
            If (Not m_DiagnosisKernel Is Nothing) Then
                m_DiagnosisSource = PWID.PACTwareEnumProjectNodeDiagnosisSource.PROTOCOL
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for a scan component registered for this catalogue node's ProgId. Without a ProgId, or
    ''' on any error, it returns Nothing and writes a trace line.
    ''' </summary>
    Private Function GetDeviceScanComponent() As PWID.IPACTwareDiagnosisKernel
        Dim returnValue As PWID.IPACTwareDiagnosisKernel = Nothing
        Dim catalogueInfo As PWID.IPACTwareCatalogueNodeInfo
        catalogueInfo = TryCast(m_CatalogueNode, PWID.IPACTwareCatalogueNodeInfo)
        Try
            If (Not catalogueInfo Is Nothing AndAlso Not String.IsNullOrEmpty(catalogueInfo.ProgId)) Then
                returnValue = GetScanComponentByRegistryEntry(catalogueInfo.ProgId, CREG_VALUENAME_DEVICE)
            End If
            If (returnValue Is Nothing) Then
                ShowData(PROT_TRACE, String.Format("INFO: There exists no device specific scan component for DTM '{0}'.", Caption), Me)
            End If
        Catch ex As Exception
            Dim errorInfo As String = String.Format("Error occured in GetDeviceScanComponent of '{0}'", Me.GetType().FullName)
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString(), Me)
            returnValue = Nothing
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Walks every subkey of CREGKEY_DIAGNOSIS_SCAN and reads its CREG_KEYNAME_SUPPORTED subkey. A
    ''' subkey qualifies when the value named componentType equals identifier exactly, including
    ''' case. The first qualifying subkey whose component loads ends the search; any exception, for
    ''' example a subkey without the supported subkey, ends it with Nothing.
    ''' </summary>
    Private Function GetScanComponentByRegistryEntry(ByVal identifier As String, ByVal componentType As String) As PWID.IPACTwareDiagnosisKernel
        Dim returnValue As PWID.IPACTwareDiagnosisKernel = Nothing
        Try
            Dim scanComponentRegKeys As String() = modGlobalConsts.CREGKEY_DIAGNOSIS_SCAN.GetSubKeyNames()
            For Each scanComponentRegKeyName As String In scanComponentRegKeys
                Dim scanComponentRegKey As Microsoft.Win32.RegistryKey = modGlobalConsts.CREGKEY_DIAGNOSIS_SCAN.OpenSubKey(scanComponentRegKeyName)
                Dim supportedRegKey As Microsoft.Win32.RegistryKey = scanComponentRegKey.OpenSubKey(CREG_KEYNAME_SUPPORTED)
                Dim supportedEntryNames As String() = supportedRegKey.GetValueNames()
                For Each supportedEntryName As String In supportedEntryNames
                    If (supportedEntryName = componentType) Then
                        Dim currentVendorProtocol As String = TryCast(supportedRegKey.GetValue(componentType), String)
                        If (currentVendorProtocol = identifier) Then
                            ' A qualifying entry whose component fails to load does not end the
                            ' search; later subkeys are still tried.
                            returnValue = LoadScanComponent(scanComponentRegKey)
                            If (Not returnValue Is Nothing) Then
                                Exit For
                            End If
                        End If
                    End If
                Next
                supportedRegKey.Close()
                scanComponentRegKey.Close()
                If (Not returnValue Is Nothing) Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim errorInfo As String = String.Format("Error occured in GetDeviceScanComponentByRegistryEntry of '{0}'", Me.GetType().FullName)
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString(), Me)
            returnValue = Nothing
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Needs the DTM itself, so GetObjectPointer loads the DTM and raises its access count; the
    ''' Finally lowers the count again. Only DTMs implementing IDtmSingleDeviceDataAccess are looked
    ''' up, under the FDT version and type values.
    ''' </summary>
    Private Function GetFdtScanComponent() As PWID.IPACTwareDiagnosisKernel
        Dim returnValue As PWID.IPACTwareDiagnosisKernel = Nothing
        Dim dtmInterface As Jigfdt.Fdt100.IDtm = TryCast(IPACTwareProjectNode3_GetObjectPointer(), Jigfdt.Fdt100.IDtm)
        If (dtmInterface IsNot Nothing) Then
            Try
                If (TypeOf dtmInterface Is Jigfdt.Fdt100.IDtmSingleDeviceDataAccess) Then
                    returnValue = GetScanComponentByRegistryEntry(CREG_VALUENAME_FDTVERSION_121, CREG_VALUENAME_FDTTYPE)
                End If
                If (returnValue Is Nothing) Then
                    ShowData(PROT_TRACE, String.Format("INFO: There exists no FDT specific scan component for DTM '{0}'.", Caption), Me)
                End If
            Catch ex As Exception
                Dim errorInfo As String = String.Format("Error occured in GetFdtScanComponent of '{0}'", Me.GetType().FullName)
                ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString(), Me)
                returnValue = Nothing
            Finally
                IPACTwareProjectNode3_ReleaseObjectPointer()
            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Applies only to a DTM under a channel whose owning device DTM supports the Connect use
    ''' case. This DTM's bus categories are matched against the protocols supported by the channel.
    ''' </summary>
    Private Function GetProtocolScanComponent() As PWID.IPACTwareDiagnosisKernel
        ' For each bus category of this DTM and each protocol supported by the channel's catalogue
        ' node, the ids are compared without braces and case-insensitively; for example "{abc}"
        ' and "ABC" match. The registry lookup then uses the category id without braces, in its
        ' original case. If no bus categories can be read, the loop fails and the Catch returns
        ' Nothing.
        Dim returnValue As PWID.IPACTwareDiagnosisKernel = Nothing
        Try
            ' check if if DeviceDTM and if the protocol(s) of the device DTM are supported
            ' determine parent DeviceDTM
            Dim tmpParentNode As PWID.IPACTwareProjectNode = m_ParentNode
            Dim deviceDtm As PWID.IPACTwareProjectNode = Nothing
            If (Not tmpParentNode Is Nothing) AndAlso (TypeOf tmpParentNode Is clsProjectNodeChannel) AndAlso (Not tmpParentNode.Parents Is Nothing AndAlso tmpParentNode.Parents.Count > 0) Then
                deviceDtm = m_ParentNode.Parents.Item(1)
            End If
            ' check if device can be accessed online
            If (Not deviceDtm Is Nothing) AndAlso Not deviceDtm.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT) Then
                ' A device DTM without the Connect use case rules out the protocol lookup.
                deviceDtm = Nothing
            End If
            If (Not deviceDtm Is Nothing) Then
                Dim catalogObject As PWID.IPACTwareCatalogueNode = tmpParentNode.CatalogueObject
                If (Not catalogObject Is Nothing) Then
                    Dim protocolIds As String() = GetProtocolIdsOfDeviceDtm()
                    Dim supportedProtocols As PWID.IPACTwareProtocolCollection = catalogObject.SupportedProtocols
                    For Each supportedProtocolId As String In protocolIds
                        For supportedProtocolIndex As Integer = 1 To supportedProtocols.Count
                            Dim supportedProtocol As PWID.IPACTwareProtocol = supportedProtocols.Item(supportedProtocolIndex)

                            Dim cleanedProtocolId As String = modFDT12Utils.RemoveBraces(supportedProtocolId)
                            Dim supportedCleanedProtocolId As String = modFDT12Utils.RemoveBraces(supportedProtocol.Id)

                            If (cleanedProtocolId.ToUpper() = supportedCleanedProtocolId.ToUpper()) Then
                                returnValue = GetScanComponentByRegistryEntry(cleanedProtocolId, CREG_VALUENAME_PROT)
                                If (Not returnValue Is Nothing) Then
                                    Exit For
                                End If
                            End If
                        Next
                        If (Not returnValue Is Nothing) Then
                            Exit For
                        End If
                    Next
                End If
            End If
            If (returnValue Is Nothing) Then
                Dim infoMessage As String = String.Format("INFO: There exists no protocol specific (Hart/Profibus) scan component for DTM '{0}'.", Caption)
                If ((Not deviceDtm Is Nothing) AndAlso Not deviceDtm.CatalogueObject.UseCaseSupported(PWID.PACTwareEnumDeviceUseCase.ID_CONNECT)) Then
                    infoMessage = infoMessage & String.Format(" Possible reason: '{0}' device use case is not supported.", PWID.PACTwareEnumDeviceUseCase.ID_CONNECT.ToString)
                End If
                ShowData(PROT_TRACE, infoMessage, Me)
            End If
        Catch ex As Exception
            Dim errorInfo As String = String.Format("Error occured in GetProtocolScanComponent of '{0}'", Me.GetType().FullName)
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString())
            returnValue = Nothing
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Loads the assembly named by the path value, with the CPACTWARE_PATH_PLACEHOLDER token
    ''' replaced by PACTware.Path. It then creates the type named by the assembly's simple name, a
    ''' dot and the object value; for an assembly named Scan and an object value Kernel that is
    ''' "Scan.Kernel". MainLanguage is passed as the only constructor argument. A type that is not a
    ''' diagnosis kernel yields Nothing.
    ''' </summary>
    Private Function LoadScanComponent(ByVal scanComponentRegKey As Microsoft.Win32.RegistryKey) As PWID.IPACTwareDiagnosisKernel
        Dim scanComponentAssembly As System.Reflection.Assembly
        Dim scanComponent As PWID.IPACTwareDiagnosisKernel = Nothing
        Dim rawScanComponentFileName As String
        Dim scanComponentFileName As String
        Dim scanComponentObjectName As String
        Try
            rawScanComponentFileName = scanComponentRegKey.GetValue(CREG_VALUENAME_PATH).ToString()
            scanComponentFileName = rawScanComponentFileName.Replace(CPACTWARE_PATH_PLACEHOLDER, PACTware.Path)
            scanComponentAssembly = System.Reflection.Assembly.LoadFrom(scanComponentFileName)
            scanComponentObjectName = scanComponentAssembly.GetName().Name & "." & scanComponentRegKey.GetValue(CREG_VALUENAME_OBJECT).ToString()
            scanComponent = TryCast(scanComponentAssembly.CreateInstance(scanComponentObjectName, False, System.Reflection.BindingFlags.CreateInstance, Nothing, New Object() {MainLanguage}, Nothing, Nothing), PWID.IPACTwareDiagnosisKernel)
        Catch ex As Exception
            Dim errorInfo As String = "Error occured while trying to load / instantiate scan component. Check method LoadScanComponent of class ScanManager."
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString())
            scanComponent = Nothing
        End Try
        Return scanComponent
    End Function

    ''' <summary>
    ''' Reads the DTM's FDT parameter document through IDtmParameter and extracts its bus category
    ''' ids. An empty document is treated as an error, and any error returns Nothing. The object
    ''' pointer taken here is released in the Finally.
    ''' </summary>
    Private Function GetProtocolIdsOfDeviceDtm() As String()
        Dim returnValue As String() = Nothing
        Try
            Dim dtmParameter As Jigfdt.Fdt100.IDtmParameter = TryCast(IPACTwareProjectNode3_GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter)
            If (Not dtmParameter Is Nothing) Then
                ' get parameters
                Dim parameters As String = dtmParameter.GetParameters("FDT")
                If (String.IsNullOrEmpty(parameters)) Then
                    Throw New Exception("Error: IDtmParameter.GetParameters() has returned an empty document!")
                End If
                returnValue = GetProtocolIdsFromParametersXml(parameters)
            Else
                Dim errorMessage As String = String.Format("Error while trying to cast DTM '{0}' into IDtmParameter.", Caption)
                ShowData(PROT_ERROR, errorMessage, Me)
            End If
        Catch ex As Exception
            Dim errorInfo As String = String.Format("Error occured in GetProtocolIdsOfDeviceDtm of '{0}'", Me.GetType().FullName)
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString())
            returnValue = Nothing
        Finally
            IPACTwareProjectNode3_ReleaseObjectPointer()
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Collects the bus category attribute of every node matched by
    ''' DTM_PARAMETER_XML_BUS_CATEGORY_XPATH. A node without the attribute contributes an empty
    ''' string, and a document without any match raises an error that ends in Nothing.
    ''' </summary>
    Private Function GetProtocolIdsFromParametersXml(ByVal parametersXml As String) As String()
        Dim returnValue As String() = Nothing
        Try
            Dim xmlClass As New PWUtil4.clsXml()
            xmlClass.XmlStream = parametersXml
            Dim protocolNodes As System.Xml.XmlNodeList = xmlClass.SelectNodes(DTM_PARAMETER_XML_BUS_CATEGORY_XPATH, xmlClass.NamespaceManager)
            If (Not protocolNodes Is Nothing AndAlso protocolNodes.Count > 0) Then
                Dim protocolIds As New System.Collections.ArrayList()
                For Each protocolNode As System.Xml.XmlNode In protocolNodes
                    Dim protocolId As String = GetAttributeValue(protocolNode, BUS_CATEGORY_ATTRIBUTE_NAME)
                    protocolIds.Add(protocolId)
                Next
                returnValue = TryCast(protocolIds.ToArray(GetType(String)), String())
            Else
                Dim errorMessage As String = String.Format("There are no fdt:BusCategories entries in DTMInformation xml." & vbLf & vbLf & "Here is the DTMInformation xml:" & vbLf & "{0}", parametersXml)
                Throw New Exception(errorMessage)
            End If
        Catch ex As Exception
            Dim errorInfo As String = String.Format("Error occured in GetProtocolIdsFromDeviceInfo of '{0}'", Me.GetType().FullName)
            ShowData(PROT_ERROR, errorInfo & vbNewLine & ex.ToString())
            returnValue = Nothing
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing node and an empty string for a missing attribute, so callers
    ''' can tell the two cases apart.
    ''' </summary>
    Private Function GetAttributeValue(ByVal node As System.Xml.XmlNode, ByVal attrname As String) As String
        If node Is Nothing Then
            Return Nothing
        End If

        Dim cXmlAttribute As System.Xml.XmlNode = node.Attributes.GetNamedItem(attrname)
        If cXmlAttribute Is Nothing Then
            Return ""
        End If
        Return cXmlAttribute.Value
    End Function

    ''' <summary>
    ''' Fetches each diagnosis text from MainLanguage in the "clsProjectNode" section, with the
    ''' English constant as default; it runs at construction and on every SetLanguage.
    ''' </summary>
    Private Sub SetLanguageDiagnosisState()
        ' Constants for diagnosis state related stuff
        Const CCLASS_PROJECTNODE_DIAGNOSISSTATE As String = "clsProjectNode"
        Const CCAPTION_TEXT_ACTIVE As String = "ActiveText"
        Const CCAPTION_TEXT_CHECKFUNCTION As String = "CheckFunctionText"
        Const CCAPTION_TEXT_FAILURE As String = "FailureText"
        Const CCAPTION_TEXT_MAINTENANCEREQUIRED As String = "MaintenanceRequiredText"
        Const CCAPTION_TEXT_PASSIVE As String = "PassiveText"
        Const CCAPTION_TEXT_OUTOFSPEC As String = "OutOfSpecText"
        Const CCAPTION_TEXT_NOTSUPPORTED As String = "NotSupportedText"
        m_ActiveText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_ACTIVE, CSTATE_ACTIVE)
        m_CheckFunctionText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_CHECKFUNCTION, CSTATE_CHECK_FUNCTION)
        m_FailureText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_FAILURE, CSTATE_FAILURE)
        m_MaintenanceRequiredText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_MAINTENANCEREQUIRED, CSTATE_MAINTENANCE_REQUIRED)
        m_PassiveText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_PASSIVE, CSTATE_PASSIVE)
        m_OutOfSpecText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_OUTOFSPEC, CSTATE_OUT_OF_SPEC)
        m_NotSupportedText = MainLanguage.GetString(CCLASS_PROJECTNODE_DIAGNOSISSTATE, CCAPTION_TEXT_NOTSUPPORTED, CSTATE_NOT_SUPPORTED)
    End Sub


    'Security Problem Callbacks through Udt Interface  is not allowed
    'Handler has a Udt Tree Access branche 
    'Common interface must be created for Callbacks without Java
    'Callback from Updatevariable is required for parameter Changesymbol all other callbacks are not needed
    Friend Sub DoOnSetTagname(ByVal oldtagname As String, ByVal newtagname As String, ByVal success As Boolean)
        ' Notifies every IPACTwareProjectNodeEvents3 sink, also when the change failed, as success
        ' tells. The sink list is cloned under its lock and called outside it, so a sink may add
        ' or remove sinks during the call without touching the list being iterated; the other
        ' DoOn* methods follow the same pattern.
        Dim tmpcolObject As PWID.IPACTwareProjectNodeEvents3
        Dim tmpcol As PWUtil4.clsCollection

        SyncLock m_CallbackCol3.SyncRoot
            tmpcol = CType(m_CallbackCol3.Clone, PWUtil4.clsCollection)
        End SyncLock
        For Each tmpcolObject In tmpcol
            tmpcolObject.OnSetTagname(CType(Me, PWID.IPACTwareDescriptor), oldtagname, newtagname, success)
        Next

    End Sub

    ''' <summary>
    ''' Passes an address change to every IPACTwareProjectNodeEvents3 sink, using the same cloned
    ''' snapshot.
    ''' </summary>
    Friend Sub DoOnAddress(ByVal oldaddress As String, ByVal newaddress As String)
        Dim tmpcolObject As PWID.IPACTwareProjectNodeEvents3
        Dim tmpcol As PWUtil4.clsCollection

        SyncLock m_CallbackCol3.SyncRoot
            tmpcol = CType(m_CallbackCol3.Clone, PWUtil4.clsCollection)
        End SyncLock
        For Each tmpcolObject In tmpcol
            tmpcolObject.OnAddress(CType(Me, PWID.IPACTwareDescriptor), oldaddress, newaddress)
        Next

    End Sub

    ''' <summary>
    ''' Sinks implementing IPACTwareProjectNodeIntEvents2 always receive the result; sinks with only
    ''' the older interface hear of a successful connect only. Because Events2 is tested first, a
    ''' sink implementing both receives just one call. For example, with success False only Events2
    ''' sinks are called.
    ''' </summary>
    Private Sub DoOnConnect(ByVal success As Boolean)
        Dim obj As Object
        Dim tmpcol As PWUtil4.clsCollection

        SyncLock m_CallbackIntCol.SyncRoot
            tmpcol = CType(m_CallbackIntCol.Clone, PWUtil4.clsCollection)
        End SyncLock
        For cnt = 1 To tmpcol.Count
            obj = tmpcol.Item(cnt)
            If TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents2 Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents2).OnConnect(m_SystemTag, success)
            ElseIf success = True And TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents).OnConnect(m_SystemTag)
            End If
        Next cnt

    End Sub

    ''' <summary>
    ''' Same dispatch rule as DoOnConnect: Events2 sinks always receive the result, older sinks only
    ''' hear of success.
    ''' </summary>
    Friend Sub DoOnDisconnect(ByVal success As Boolean)
        Dim obj As Object
        Dim tmpcol As PWUtil4.clsCollection
        SyncLock m_CallbackIntCol.SyncRoot
            tmpcol = CType(m_CallbackIntCol.Clone, PWUtil4.clsCollection)
        End SyncLock
        For cnt = 1 To tmpcol.Count
            obj = tmpcol.Item(cnt)
            If TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents2 Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents2).OnDisConnect(m_SystemTag, success)
            ElseIf success = True And TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents).OnDisConnect(m_SystemTag)
            End If
        Next cnt

    End Sub

    ''' <summary>
    ''' Same dispatch rule as DoOnConnect, for the end of a download.
    ''' </summary>
    Friend Sub DoOnDownload(ByVal success As Boolean)
        Dim obj As Object
        Dim tmpcol As PWUtil4.clsCollection

        SyncLock m_CallbackIntCol.SyncRoot
            tmpcol = CType(m_CallbackIntCol.Clone, PWUtil4.clsCollection)
        End SyncLock
        For cnt = 1 To tmpcol.Count
            obj = tmpcol.Item(cnt)
            If TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents2 Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents2).OnDownload(m_SystemTag, success)
            ElseIf success = True And TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents).OnDownload(m_SystemTag)
            End If
        Next cnt
    End Sub

    ''' <summary>
    ''' Same dispatch rule as DoOnConnect, for the end of an upload.
    ''' </summary>
    Friend Sub DoOnUpload(ByVal success As Boolean)
        Dim obj As Object
        Dim tmpcol As PWUtil4.clsCollection

        SyncLock m_CallbackIntCol.SyncRoot
            tmpcol = CType(m_CallbackIntCol.Clone, PWUtil4.clsCollection)
        End SyncLock
        For cnt = 1 To tmpcol.Count
            obj = tmpcol.Item(cnt)
            If TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents2 Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents2).OnUpload(m_SystemTag, success)
            ElseIf success = True And TypeOf obj Is PWID.IPACTwareProjectNodeIntEvents Then
                CType(obj, PWID.IPACTwareProjectNodeIntEvents).OnUpload(m_SystemTag)
            End If
        Next cnt
    End Sub

    ''' <summary>
    ''' Generates a new GUID for each transaction and announces it to every sink implementing
    ''' IPACTwareTransactionEvents; the caller must pass the same id to DoTransactionEnd. After
    ''' Dispose the collection is Nothing and an empty id is returned.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim tmpcolObject As Object
        Dim InvokeId As String = ""
        Dim tmpcol As PWUtil4.clsCollection

        If Not m_CallbackCol Is Nothing Then
            InvokeId = PWUtil4.clsGuid.GetGuid
            SyncLock m_CallbackCol.SyncRoot
                tmpcol = CType(m_CallbackCol.Clone, PWUtil4.clsCollection)
            End SyncLock
            For Each tmpcolObject In tmpcol
                If TypeOf tmpcolObject Is PWID.IPACTwareTransactionEvents Then
                    CType(tmpcolObject, PWID.IPACTwareTransactionEvents).OnTransactionStart(InvokeId)
                End If

            Next

        End If
        DoTransactionStart = InvokeId
    End Function

    ''' <summary>
    ''' Closes the transaction opened by DoTransactionStart for the same sinks; after Dispose
    ''' nothing is sent.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim tmpcolObject As Object
        Dim tmpcol As PWUtil4.clsCollection
        If Not m_CallbackCol Is Nothing Then
            SyncLock m_CallbackCol.SyncRoot
                tmpcol = CType(m_CallbackCol.Clone, PWUtil4.clsCollection)
            End SyncLock
            For Each tmpcolObject In tmpcol
                If TypeOf tmpcolObject Is PWID.IPACTwareTransactionEvents Then
                    CType(tmpcolObject, PWID.IPACTwareTransactionEvents).OnTransactionEnd(invokeid, success)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' With dynamic visibility, channels are shown only when at least two of them have children; in
    ''' that case exactly the channels with children become visible, and otherwise every channel is
    ''' hidden. For example, with three channels of which two have children, those two are shown and
    ''' the third is hidden; with only one channel having children, all three are hidden.
    ''' </summary>
    Friend Sub UpdateDynamicChannelVisibleState()
        If m_DynamicVisible Then
            Dim tmpcount As Integer
            For cnt = 1 To m_ChildCol.Count
                Dim projectNode As PWID.IPACTwareProjectNode = m_ChildCol.Item(cnt)
                If projectNode.Childs.Count > 0 Then
                    tmpcount += 1
                    ' Counting stops at two, because only "more than one" matters for the choice
                    ' below.
                    If tmpcount > 1 Then
                        Exit For
                    End If
                End If
            Next
            If tmpcount > 1 Then
                For cnt = 1 To m_ChildCol.Count
                    Dim projectNode As PWID.IPACTwareProjectNode = m_ChildCol.Item(cnt)
                    If projectNode.Childs.Count > 0 Then
                        projectNode.Visible = True
                    Else
                        projectNode.Visible = False
                    End If
                Next
            Else
                For cnt = 1 To m_ChildCol.Count
                    Dim projectNode As PWID.IPACTwareProjectNode = m_ChildCol.Item(cnt)
                    projectNode.Visible = False
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paired with ResetDeleteBlocked; each call must be matched, because DeleteProjectNode refuses
    ''' while the counter is above zero.
    ''' </summary>
    Friend Sub SetDeleteBlocked()
        Threading.Interlocked.Increment(m_DeleteBlocked)
    End Sub

    Friend Sub ResetDeleteBlocked()
        Threading.Interlocked.Decrement(m_DeleteBlocked)
    End Sub

    ''' <summary>
    ''' Used by other nodes, mostly children, to hold this node loaded. True adds one block and
    ''' False removes one, never going below zero; for example, False on a count of 0 leaves it at
    ''' 0, so an unmatched release cannot cancel a later block.
    ''' </summary>
    Public WriteOnly Property GarbageCollectionBlocked() As Boolean
        Set(ByVal value As Boolean)
            SyncLock m_DtmWrapperLock
                If value Then
                    m_GarbageCollectionBlockedCount += 1
                Else
                    m_GarbageCollectionBlockedCount -= 1
                    If m_GarbageCollectionBlockedCount < 0 Then
                        m_GarbageCollectionBlockedCount = 0
                    End If
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Moves the DTM to another channel, which must be a channel node with an owning device. The
    ''' steps are: the DTM confirms it can leave, the owning device's FDT communication object for
    ''' the channel caption is fetched, the DTM confirms it can join, and only then are the FDT
    ''' parent, the parent collections and the channel name switched. Any refused step leaves the
    ''' node in place and reports an error text if one was given.
    ''' </summary>
    Friend Function MoveNode(ByVal newparentnode As PWID.IPACTwareProjectNode) As Boolean
        Dim tmperr As String
        Dim newsystemtag As String
        Dim mygarbageboxfdtcommunication As Object = Nothing 'Security Problem GarbageBox.FdtCommunication
        Dim tmpparentnode As PWID.IPACTwareProjectNode

        MoveNode = True

        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            'The DTMCOLLECTION in main FdtApplication (GarbageBox) is addressed before any UI manipulation
            'to ensure, compliance with FDT specification that nodes are always moved within the GarbageBox and
            'might be relocated to another channel that is hosted in the GarbageBox.
            'Container Manipulation during shutdown process are not part of the FDT case metioned above.
            tmperr = ""
            newsystemtag = ""
            mygarbageboxfdtcommunication = Nothing

            MoveNode = TypeOf newparentnode Is clsProjectNodeChannel
            If MoveNode Then
                ' The current DTM must agree to leave its parent before anything else is checked.
                MoveNode = m_DtmWrapper.ValidateRemove
            End If

            If MoveNode Then
                MoveNode = (newparentnode.Parents.Count > 0)
            End If

            If MoveNode Then
                tmpparentnode = newparentnode.Parents.Item(1)
                ' The communication object is looked up on the device that owns the target
                ' channel, by the channel's caption. When none is found, ValidateAdd is skipped
                ' and the move goes ahead with Nothing.
                mygarbageboxfdtcommunication = clsFdtDtm.GetFdtCommunication(tmpparentnode, newparentnode.Caption)
                If Not mygarbageboxfdtcommunication Is Nothing Then
                    MoveNode = m_DtmWrapper.ValidateAdd(mygarbageboxfdtcommunication, tmperr, newsystemtag)
                End If
            End If

            If MoveNode Then
                ' Detaches from the old FDT parent first. The old parent's OnRemoveChild must run
                ' before m_ParentNode is replaced, because it is called through the old reference.
                clsFdtDtm.RemoveFromParent(Me, m_ParentNode, True)
                m_ChildConnectedWithParent = False
                With CType(m_ParentsCol, clsProjectNodeCollection)
                    .Remove(m_ParentNode)
                    .Add(newparentnode)
                    CType(m_ParentNode, PWID.IPACTwareProjectNodeTopology).OnRemoveChild(Me)
                    m_ParentNode = newparentnode
                    CType(m_ParentNode, PWID.IPACTwareProjectNodeTopology).OnAddChild(Me)
                End With
                m_Channel = newparentnode.Caption
                m_DtmWrapper.Channel = m_Channel
                m_DtmWrapper.InformAdd(mygarbageboxfdtcommunication, newsystemtag)
                m_ChildConnectedWithParent = True

            End If


            If Not MoveNode Then
                ' The error text is copied into newsystemtag, so the ShowData below also logs it;
                ' a refused move with error text therefore produces both a PWBOError entry and a
                ' protocol line.
                If tmperr <> "" Then
                    newsystemtag = tmperr
                    PWBOError.Add(PWDO, FormatString(FillString(GetMessage(MSG_FDT_DTMLOADERROR), m_DtmWrapper.Caption & "|" & tmperr)))
                End If
                If newsystemtag <> "" Then
                    ShowData(PROT_ERROR, "Error creating dtm: " + m_DtmWrapper.Caption + " Error: " + newsystemtag)
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

    End Function

    ''' <summary>
    ''' Remembered so DeleteProjectNode can close the property window belonging to this node.
    ''' </summary>
    Friend WriteOnly Property PropertyWindowId() As String
        Set(ByVal value As String)
            'Base is working with a new created window. No change event must be fired.
            m_PropertyWindowId = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first call after a save has any effect. It sets the flag and re-applies the current
    ''' state through ChangeState, which then turns it into PERSISTENTMODIFIED and notifies sinks;
    ''' GetData(True) clears the flag again.
    ''' </summary>
    Friend Sub SetCommentChangeFlag()
        If m_CommentChanged = True Then
            Exit Sub
        End If
        m_CommentChanged = True
        Me.ChangeState = m_ChangeState
    End Sub

    ''' <summary>
    ''' Stores the text only; marking the node as changed is left to SetCommentChangeFlag.
    ''' </summary>
    Friend WriteOnly Property Comment() As String
        Set(ByVal value As String)
            If value <> m_Comment Then
                m_Comment = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the online state once and sends it to each sink, first for this node and then for
    ''' every channel child, so the channels show the same state as their device.
    ''' </summary>
    Friend Sub UpdateOnlineState()
        If Not Me.IsDisposed Then
            Dim tmpOnlineState As PWID.PACTwareEnumNodeOnlineState
            Dim obj As PWID.IPACTwareProjectNodeEvents
            Dim tmpcol As PWUtil4.clsCollection
            Dim cnt As Integer

            SyncLock m_CallbackCol.SyncRoot
                tmpcol = DirectCast(m_CallbackCol.Clone, PWUtil4.clsCollection)
            End SyncLock
            'Security problem Access other Objects
            tmpOnlineState = CType(Me, PWID.IPACTwareProjectNode).OnlineState
            For Each obj In tmpcol
                obj.OnOnlineState(Me, tmpOnlineState)
                For cnt = 1 To m_ChildCol.Count
                    If TypeOf m_ChildCol.Item(cnt) Is clsProjectNodeChannel Then
                        obj.OnOnlineState(m_ChildCol.Item(cnt), tmpOnlineState)
                    End If
                Next cnt
            Next

        End If

    End Sub


    ''' <summary>
    ''' In multi-thread mode each node gets its own synchronizer, created on first use; otherwise,
    ''' or when creation fails, PWDOInt's shared synchronizer is returned. LoadDTMWrapper and
    ''' DeleteProjectNode compare its thread with the current one to decide whether to dispatch.
    ''' </summary>
    Friend ReadOnly Property Synchronizer() As clsSynchronizer
        Get
            If m_Synchronizer Is Nothing Then
                If PWDOInt.ThreadMode = CTHREAD_MULTI Then
                    'Character safe
                    'Security problem this call is not allowed need 
                    'Need Safe Synchronization Stack or Queue or direct from thread variable
                    m_Synchronizer = PWDOInt.NewSynchronizer("PWDO_FDT12 NODETHREAD")
                End If
            End If
            Synchronizer = m_Synchronizer
            If Synchronizer Is Nothing Then
                If Not PWDOInt Is Nothing Then
                    Synchronizer = PWDOInt.Synchronizer
                End If
            End If
        End Get
    End Property


    Friend ReadOnly Property ParentNode() As PWID.IPACTwareProjectNode
        Get
            ParentNode = m_ParentNode
        End Get
    End Property

    ''' <summary>
    ''' Switches the loaded DTM's language and reloads the diagnosis texts; an unloaded DTM picks up
    ''' the language when it is next loaded.
    ''' </summary>
    Friend Sub SetLanguage()
        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock
        Try
            If m_Loaded Then
                m_DtmWrapper.SetLanguage()
            End If
            SetLanguageDiagnosisState()
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Tries to unload this node's DTM to free resources and returns True only when nothing was
    ''' loaded or the unload request was accepted. It refuses while the node is blocked, while an
    ''' earlier unload is still pending, while a child DTM (or sourcedtm) is loaded, while the node
    ''' is newly created or when the wrapper says an unload is not possible. The dataset is
    ''' rewritten first if needed, because the unloaded node depends on the temporary file.
    ''' </summary>
    Friend Function GarbageCollectDeleteNodeDtm(ByVal sourcedtm As clsProjectNode) As Boolean
        Dim tmpUnloadAllowed As Boolean = False

        GarbageCollectDeleteNodeDtm = False

        If m_GarbageCollectionBlockedCount > 0 Then
            Exit Function
        End If

        If m_DtmWrapperGarbageCollect IsNot Nothing Then
            Exit Function
        End If

        ' Nothing loaded counts as already collected.
        If Not m_Loaded Then
            'Nothing open
            GarbageCollectDeleteNodeDtm = True
            Exit Function
        End If


        ' A direct device child that is loaded, or that is sourcedtm, keeps this DTM loaded; for a
        ' channel child, every loaded node under that channel does the same. For example, a device
        ' whose channel holds one loaded child DTM is left alone.
        If Not m_ChildCol Is Nothing Then
            'sourcedtm Is only unloaded if there Is no dtm that is open always one dtm is open on
            'initial project load.
            Dim childnode As PWID.IPACTwareProjectNode

            tmpUnloadAllowed = True

            For cnt = 1 To m_ChildCol.Count
                childnode = m_ChildCol.Item(cnt)
                If TypeOf childnode Is clsProjectNode Then
                    If childnode.Loaded Or childnode Is sourcedtm Then
                        tmpUnloadAllowed = False
                        Exit For
                    End If
                Else
                    Dim subchildnode As PWID.IPACTwareProjectNode
                    If Not childnode.Childs Is Nothing Then
                        For cnt1 = 1 To childnode.Childs.Count
                            subchildnode = childnode.Childs.Item(cnt1)
                            If TypeOf subchildnode Is clsProjectNode Or subchildnode Is sourcedtm Then
                                If subchildnode.Loaded Then
                                    tmpUnloadAllowed = False
                                    Exit For
                                End If
                            End If
                        Next cnt1
                    End If
                    If tmpUnloadAllowed = False Then
                        Exit For
                    End If
                End If
            Next cnt

            If Not tmpUnloadAllowed Then
                Exit Function
            End If
        End If

        ' Nodes still on PWDOInt's list of newly created nodes are never unloaded.
        If PWDOInt.NewCreatedNodeList.Contains(Me) Then
            Exit Function
        End If

        If Not m_DtmWrapper.GarbageUnloadPossible() Then Exit Function

        ' if a persistent dataset is already existing within *.akt file, there is no need to
        ' read persistent data and to save it into a file. So the request for persistent data
        ' only should be done if necessary
        If m_DtmWrapper.TriggerParameterVariables(False, False, True) = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Or m_PersistentDataFile = "" Or m_PersistentDataChanged Or m_DataVersion < CAKTVERSION Then
            CreatePersistentDataSet()

        End If

        ' Without a dataset file the DTM could not be restored, so it stays loaded and False is
        ' returned.
        If m_PersistentDataFile <> "" Then
            ShowData(PROT_TRACE, "Begin Shutdown Dtm: " + m_SystemTag, Me)

            'Store some data in node for the case that the dtm is marked in the future for deletion
            'so every base read out will have some required information ( at least Vendor and Devicename )
            'Parameterdata must not be loaded (Before Clipboardflag Tests for Container Problem)
            m_LastConnectState = CType(Me, PWID.IPACTwareProjectNode).OnlineState
            m_LastCaption = m_DtmWrapper.Caption
            m_LastTagname = m_DtmWrapper.Tagname
            m_LastAddress = m_DtmWrapper.Address(False)

            SyncLock m_DtmWrapperLock
                ' The block count is checked again under the lock, because another thread may have
                ' started using the wrapper since the check at the top; in that case nothing is
                ' handed over and False is returned.
                If m_GarbageCollectionBlockedCount <= 0 Then
                    m_DtmWrapperGarbageCollect = m_DtmWrapper
                    m_Loaded = False
                    m_DtmWrapper = Nothing
                End If
            End SyncLock

            If m_DtmWrapperGarbageCollect IsNot Nothing Then
                ' The unload runs in garbage collection mode. A later
                ' CallbackDtmWrapper_DtmDeleted(True) clears m_DtmWrapperGarbageCollect once it
                ' completes.
                GarbageCollectDeleteNodeDtm = m_DtmWrapperGarbageCollect.PrepareToDelete(False, True)

                ' If the DTM refuses, the wrapper is restored as the live one, unless a new
                ' wrapper was loaded meanwhile, and the pending slot is freed for the next
                ' attempt.
                If GarbageCollectDeleteNodeDtm = False Then
                    SyncLock m_DtmWrapperLock
                        If m_DtmWrapper Is Nothing Then
                            m_DtmWrapper = m_DtmWrapperGarbageCollect
                            m_Loaded = True
                        End If
                        m_DtmWrapperGarbageCollect = Nothing
                    End SyncLock
                End If
            End If
        Else
            ShowData(PROT_TRACE, "No Persistent data", Me)
        End If


    End Function


    ''' <summary>
    ''' Refuses while delete is blocked. A permanent delete of an unloaded node first loads the DTM
    ''' with beforedeletepermanent True so the DTM can take part. The property window is closed
    ''' first. A loaded DTM must agree to close all its user interfaces before DeleteDTMWrapper runs
    ''' on the node's synchronizer thread; an unloaded node is released through
    ''' clsFdtDtm.ReleaseProjectNode.
    ''' </summary>
    Friend Function DeleteProjectNode(ByVal deletepermanent As Boolean) As Boolean
        'deletepermanent
        'True  : Delete *.akt *.adb
        'False : Delete *.akt =>*.adb stays for UnDelete

        Dim tmpPWWindow As PWID.IPACTwareWindow
        Dim tmpSync As clsSynchronizer

        If m_DeleteBlocked > 0 Then
            Return False
        End If

        DeleteProjectNode = True
        If deletepermanent And m_Loaded = False Then
            ' If this load fails, m_Loaded stays False and the node is released without a DTM
            ' below.
            LoadDTMWrapper(True)
        End If


        If m_PropertyWindowId <> "" Then
            tmpPWWindow = PWPOWindowCol.Item(m_PropertyWindowId)
            If Not tmpPWWindow Is Nothing Then
                tmpPWWindow.Unload()
            End If
        End If

        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            If m_Loaded Then
                DeleteProjectNode = m_DtmWrapper.PrepareToRelaseCloseAllUIs(deletepermanent)

                If DeleteProjectNode Then
                    'Delete Dtm
                    tmpSync = Me.Synchronizer
                    If tmpSync IsNot Nothing Then
                        If tmpSync.Thread Is System.Threading.Thread.CurrentThread Then
                            tmpSync = Nothing 'Thread is syncronized
                        End If
                    End If

                    ' No synchronizer, or already on its thread: the delete runs directly instead
                    ' of being invoked.
                    If tmpSync Is Nothing Then
                        DeleteProjectNode = DeleteDTMWrapper(deletepermanent)
                    Else
                        'Safe Character
                        Dim tmpdeletedelegate As New DeleteDtmWrapperDelegate(AddressOf DeleteDTMWrapper)
                        DeleteProjectNode = CBool(tmpSync.Invoke(tmpdeletedelegate, deletepermanent))
                    End If
                End If
            Else
                DeleteProjectNode = clsFdtDtm.ReleaseProjectNode(Me, deletepermanent)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

    End Function


    ''' <summary>
    ''' Lets DeleteDTMWrapper run through the synchronizer's Invoke with its Boolean result.
    ''' </summary>
    Private Delegate Function DeleteDtmWrapperDelegate(ByVal deletepermanent As Boolean) As Boolean

    ''' <summary>
    ''' Loads the DTM on demand; Nothing means loading failed or has failed before.
    ''' </summary>
    Friend ReadOnly Property DTMWrapper() As clsFdtDtm
        Get
            If LoadDTMWrapper(False) Then
                Return m_DtmWrapper
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Acts only on a real change. It updates both the live and the remembered value, so the new
    ''' state is saved and still reported after an unload, and passes the old and new state to every
    ''' IPACTwareProjectNodeEvents3 sink.
    ''' </summary>
    Friend WriteOnly Property DeviceChangeState() As PWID.PACTwareEnumDeviceChangeState
        Set(ByVal Value As PWID.PACTwareEnumDeviceChangeState)
            If Value <> m_DeviceChangeState Then
                Dim oldstate = m_DeviceChangeState

                m_DeviceChangeState = Value
                m_LastDeviceChangeState = Value

                Dim tmpcol As PWUtil4.clsCollection
                SyncLock m_CallbackCol3.SyncRoot
                    tmpcol = DirectCast(m_CallbackCol3.Clone, PWUtil4.clsCollection)
                End SyncLock
                Dim tmpcolobject As PWID.IPACTwareProjectNodeEvents3
                For Each tmpcolobject In tmpcol
                    tmpcolobject.OnDeviceChangeState(CType(Me, PWID.IPACTwareDescriptor), oldstate, m_DeviceChangeState)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' While the comment or persistent data flag is set, any requested state becomes
    ''' PERSISTENTMODIFIED. A modified or transient state sets m_PersistentDataChanged and the
    ''' change date, and that flag stays set until GetData(True); for example, after one
    ''' TRANSIENTMODIFIED every later request is forced to PERSISTENTMODIFIED. Sinks are notified
    ''' only when the stored state actually changes.
    ''' </summary>
    Friend WriteOnly Property ChangeState() As PWID.PACTwareEnumNodeChangeState
        Set(ByVal Value As PWID.PACTwareEnumNodeChangeState)
            Dim obj As PWID.IPACTwareProjectNodeEvents
            Dim tmpcol As PWUtil4.clsCollection

            If m_CommentChanged Or m_PersistentDataChanged Then
                Value = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED
            End If

            If Value <> m_ChangeState Then
                m_ChangeState = Value

                'Security problem Need properties to set Callback from 
                If Value = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED Or Value = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_TRANSIENTMODIFIED Then
                    m_PersistentDataChanged = True
                    m_ChangeDate = Now()
                End If

                'Alle Ansichtsfenster == Datenänderungen
                SyncLock m_CallbackCol.SyncRoot
                    tmpcol = CType(m_CallbackCol.Clone, PWUtil4.clsCollection)
                End SyncLock
                For Each obj In tmpcol
                    obj.OnChangeState(Me, m_ChangeState)
                Next obj
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name of the channel in the parent under which this DTM is placed.
    ''' </summary>
    Friend ReadOnly Property Channel() As String
        Get
            Channel = m_Channel
        End Get
    End Property

    ''' <summary>
    ''' Starts a DTM function call when none is active on this node. The id is registered with
    ''' FDTContainer before the request, so CallbackIDtmEvents_OnInvokedFunctionFinished can match
    ''' the finish event; a refused request unregisters and clears it. An already active call, or a
    ''' disposed node, returns False with "Invoke function already active!".
    ''' </summary>
    Friend Function DoInvokeFunction(ByVal funccallstr As String, ByRef errstr As String) As Boolean


        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            SyncLock m_InvokedFunctionLockObject
                If Not Me.IsDisposed And m_InvokedFunctionId = "" Then
                    ' The GUID is stored without braces, in upper case as the container passes it back.
                    ' CallbackIDtmEvents_OnInvokedFunctionFinished matches this exact string.
                    m_InvokedFunctionId = UCase(RemoveBraces(PWUtil4.clsGuid.GetGuid))
                    DoInvokeFunction = True
                End If
            End SyncLock
            If DoInvokeFunction Then
                FDTContainer.AddInvokeFunction(m_InvokedFunctionId, m_SystemTag)
                DoInvokeFunction = modFdtCall.InvokeFunctionRequest(Me, m_DtmWrapper.FdtDtm, m_InvokedFunctionId, funccallstr, errstr)
                If DoInvokeFunction = False Then
                    FDTContainer.RemoveInvokeFunction(m_InvokedFunctionId)
                    m_InvokedFunctionId = ""
                End If
            Else
                errstr = "Invoke function already active!"
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try
    End Function


    ''' <summary>
    ''' While loaded, returns the DTM caption (the catalogue name when that is empty) and refreshes
    ''' the caption, tagname and address cache. While unloaded, the cached caption is decorated: a
    ''' cached "Sensor" becomes "[LOAD ERROR] Sensor" after a failed load, or "Sensor -" when
    ''' PWDOInt.DisplayLoadState is set. If reading fails, the base name or "Sensor (DELETED)" is
    ''' returned.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Dim tmpDtmWrapper As clsFdtDtm

            Try
                tmpDtmWrapper = Me.m_DtmWrapper

                If m_Loaded And Not tmpDtmWrapper Is Nothing Then
                    IPACTwareInfomation_Name = tmpDtmWrapper.Caption

                    If IPACTwareInfomation_Name = "" Then
                        If Not m_CatalogueNode Is Nothing Then
                            IPACTwareInfomation_Name = m_CatalogueNode.Name
                        End If
                    End If
                    m_LastCaption = IPACTwareInfomation_Name
                    m_LastTagname = tmpDtmWrapper.Tagname
                    m_LastAddress = tmpDtmWrapper.Address(False)

                Else
                    'Protection of this call is not allowed
                    IPACTwareInfomation_Name = m_LastCaption
                    If m_LoadErrorFlag Then
                        IPACTwareInfomation_Name = "[LOAD ERROR] " + IPACTwareInfomation_Name
                    ElseIf PWDOInt.DisplayLoadState Then
                        IPACTwareInfomation_Name = IPACTwareInfomation_Name + " -"
                    End If
                End If
            Catch ex As Exception
                If m_LastCaption = "" Then
                    IPACTwareInfomation_Name = MyBase.IPACTwareInfomation_Name
                Else
                    IPACTwareInfomation_Name = m_LastCaption + " (DELETED)"
                End If
            End Try
        End Get
    End Property

    'TOPOLOGY

    Public Sub OnAddChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnAddChild
        ' Children of a disposed node are not recorded.
        If Not Me.IsDisposed Then
            Dim tmpChildCol As clsProjectNodeCollection
            tmpChildCol = CType(m_ChildCol, clsProjectNodeCollection)
            If Not tmpChildCol Is Nothing Then
                tmpChildCol.Add(node)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Tells the wrapper that a channel deletion is in progress before the child leaves the
    ''' collection; disposed nodes ignore the call.
    ''' </summary>
    Public Sub OnRemoveChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnRemoveChild
        Dim tmpChildCol As clsProjectNodeCollection
        If Not Me.IsDisposed Then
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If Not m_DtmWrapper Is Nothing Then
                    m_DtmWrapper.SetChannelDeleteActive()
                End If

                tmpChildCol = CType(m_ChildCol, clsProjectNodeCollection)
                If Not tmpChildCol Is Nothing Then
                    tmpChildCol.Remove(node)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Every catalogue entry is accepted as a child; checks happen elsewhere, for example in
    ''' MoveNode.
    ''' </summary>
    Public Function AddChildValid(ByVal node As PWID.IPACTwareCatalogueNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.AddChildValid
        AddChildValid = True
    End Function

    ''' <summary>
    ''' Removal is always allowed at this level.
    ''' </summary>
    Public Function RemoveChildValid(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.RemoveChildValid
        RemoveChildValid = True
    End Function


    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWPROJECTNODE
        End Get
    End Property

    ''' <summary>
    ''' The system tag doubles as the descriptor id; a node created without one takes the base class
    ''' id once and keeps it.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            If m_SystemTag = "" Then
                m_SystemTag = MyBase.IPACTwareDescriptor_id
            End If
            Return m_SystemTag
        End Get
    End Property

    ''' <summary>
    ''' Reading the source triggers the one-time kernel lookup; assigned values are ignored.
    ''' </summary>
    Public Overloads Property DiagnosisSource() As PWID.PACTwareEnumProjectNodeDiagnosisSource Implements PWID.IPACTwareProjectNodeDiagnosis2.DiagnosisSource
        Get
            ' ensure to have a full initialized DiagnosisKernel
            InitializeDiagnosisKernel()
            Return m_DiagnosisSource
        End Get
        Set(ByVal value As PWID.PACTwareEnumProjectNodeDiagnosisSource)
            ' property is read only
        End Set
    End Property

    ''' <summary>
    ''' Hands out a clone, so each caller gets its own kernel instance. A kernel that cannot be
    ''' cloned is never returned, and the caller receives Nothing.
    ''' </summary>
    Public Function GetDiagnosisKernel() As PWID.IPACTwareDiagnosisKernel Implements PWID.IPACTwareProjectNodeDiagnosis2.GetDiagnosisKernel
        Dim returnValue As PWID.IPACTwareDiagnosisKernel = Nothing
        ' ensure to have a full initialized DiagnosisKernel
        InitializeDiagnosisKernel()
        If (Not m_DiagnosisKernel Is Nothing) Then
            Dim cloneableDiagnosisKernel As ICloneable = TryCast(m_DiagnosisKernel, ICloneable)
            If (Not cloneableDiagnosisKernel Is Nothing) Then
                returnValue = TryCast(cloneableDiagnosisKernel.Clone(), PWID.IPACTwareDiagnosisKernel)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' The sink must also implement IPACTwareDescriptor, because its id is the collection key.
    ''' Adding an id a second time fails silently and still returns True; a disposed node returns
    ''' False.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.AddEventSink

        Dim desc As PWID.IPACTwareDescriptor
        AddEventSink = False
        Try
            TraceIn()
            If Not Me.IsDisposed Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    SyncLock m_CallbackCol.SyncRoot
                        m_CallbackCol.Add(sink, desc.id)
                    End SyncLock
                Catch ex As Exception
                    'Object already added
                End Try
                AddEventSink = True
            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Function

    ''' <summary>
    ''' Removes by descriptor id; an unknown id or a disposed node returns False.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.RemoveEventSink
        Dim desc As PWID.IPACTwareDescriptor
        RemoveEventSink = False

        Try
            TraceIn()
            If Not Me.IsDisposed Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    SyncLock m_CallbackCol.SyncRoot
                        m_CallbackCol.Remove(desc.id)
                    End SyncLock
                    RemoveEventSink = True
                Catch ex As Exception
                    'objekt not found
                End Try
            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    ''' <summary>
    ''' Registers the observer with FDTContainer and, once that succeeds, loads the DTM and raises
    ''' its access count, then runs garbage collection passing this node. The result is the
    ''' container's answer, even if the DTM could not be loaded.
    ''' </summary>
    Public Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.AddObjectCallbackObserver
        Dim tmpDtmWrapper As clsFdtDtm
        Dim tmpAddState As Boolean = False

        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                tmpAddState = FDTContainer.AddObserver(IPACTwareDescriptor_id, sink)
                If tmpAddState Then
                    tmpDtmWrapper = DTMWrapper
                    If Not tmpDtmWrapper Is Nothing Then
                        ' During Initial Org Callback Cycle of PW Dtm Instantiation Does Trigger FDT Container Callback OnProgress
                        ' AddObserver Is correct working using FDT Container Callback while being in LoadDtmWrapper Function
                        tmpDtmWrapper.AccessInc()
                        PWDOInt.DoGarbageCollection(Me)
                    End If
                End If
            Catch ex As Exception
                Throw ex
            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        AddObjectCallbackObserver = tmpAddState

    End Function

    ''' <summary>
    ''' Counterpart of AddObjectCallbackObserver: lowers the access count only when a wrapper is
    ''' present, and never loads a DTM.
    ''' </summary>
    Public Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.RemoveObjectCallbackObserver
        Dim tmpDtmWrapper As clsFdtDtm
        Dim tmpRemoveState As Boolean = False
        Try
            TraceIn()

            If Not FDTContainer Is Nothing Then
                tmpRemoveState = FDTContainer.DeleteObserver(IPACTwareDescriptor_id, sink)
            End If

            If tmpRemoveState Then
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount += 1
                End SyncLock

                Try
                    tmpDtmWrapper = Me.m_DtmWrapper
                    If Not tmpDtmWrapper Is Nothing Then
                        ' Within this Function the GarbageCollection Call should not be done
                        ' Durin Clsdtm dispose PWCallback functions UnRegister sinks. Some Call AccessInc and AccessDec functions
                        ' Cause of the fact GarbageCollection is done in two steps of clsDtm.Dispose() activities are delayed for the Next
                        ' Dispose does so after clsDtm is Disposed in middle of this call the m_DtmWrapper can't be accessed (Null reference!)
                        tmpDtmWrapper.AccessDec()
                    End If
                Catch ex As Exception
                    Throw ex
                Finally
                    SyncLock m_DtmWrapperLock
                        m_GarbageCollectionBlockedCount -= 1
                    End SyncLock
                End Try
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        RemoveObjectCallbackObserver = tmpRemoveState
    End Function

    Public ReadOnly Property CatalogueObject() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareProjectNode.CatalogueObject
        Get
            CatalogueObject = m_CatalogueNode
        End Get
    End Property

    ''' <summary>
    ''' Returns the string another component stored under its descriptor id, or an empty string when
    ''' none exists or the node is disposed.
    ''' </summary>
    Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwareProjectNode.GetPersistentData
        Dim dataset As clsDataSet
        Dim tmpRetData As String = ""


        Try
            TraceIn()

            If Not Me.IsDisposed Then
                dataset = Nothing
                Try
                    dataset = CType(m_PersDataCol.Item(Descriptor.id), clsDataSet)
                Catch ex As Exception
                    'Nothing found
                End Try

                If Not dataset Is Nothing Then
                    tmpRetData = dataset.Data
                End If
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        GetPersistentData = tmpRetData
    End Function


    ''' <summary>
    ''' A changed value replaces the stored entry; an equal value keeps it unchanged. Only a new or
    ''' replaced entry triggers a project change; for example, storing the same string again returns
    ''' True without any trigger.
    ''' </summary>
    Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareProjectNode.SetPersistentData
        Dim dataset As clsDataSet
        SetPersistentData = False

        Try

            TraceIn()

            If Not Me.IsDisposed Then
                SyncLock m_PersDataCol.SyncRoot
                    dataset = CType(m_PersDataCol.Item(Descriptor.id), clsDataSet)

                    If Not dataset Is Nothing AndAlso dataset.Data <> data Then
                        m_PersDataCol.Remove(Descriptor.id)
                        dataset = Nothing
                    End If

                    If dataset Is Nothing Then
                        m_PersDataCol.Add(New clsDataSet(Descriptor.id, data), Descriptor.id)
                    End If
                End SyncLock

                If dataset Is Nothing Then
                    If TypeOf PWBO.Project Is PWID.IPACTwareProject3 Then
                        CType(PWBO.Project, PWID.IPACTwareProject3).TriggerProjectChange()
                    End If
                End If

                SetPersistentData = True
            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function


    ''' <summary>
    ''' Same text as IPACTwareInfomation_Name, including the load error and load state decorations.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareProjectNode.Caption
        Get
            Caption = CType(Me, PWID.IPACTwareInfomation).Name
        End Get
    End Property


    ''' <summary>
    ''' A loaded DTM refreshes its parameter variables first, so pending changes reach m_ChangeState
    ''' before it is returned; an unloaded node returns the stored state.
    ''' </summary>
    Private ReadOnly Property ChangeState2() As PWID.PACTwareEnumNodeChangeState Implements PWID.IPACTwareProjectNode.ChangeState
        Get
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If m_Loaded Then
                    m_DtmWrapper.TriggerParameterVariables(True)
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            ChangeState2 = m_ChangeState
        End Get
    End Property

    Public ReadOnly Property Childs() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Childs
        Get
            Childs = m_ChildCol
        End Get
    End Property

    ''' <summary>
    ''' Loads the DTM if needed; an empty string is returned when loading fails.
    ''' </summary>
    Public Function GetPrintStream(ByVal type As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNode.GetPrintStream
        GetPrintStream = ""

        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                    GetPrintStream = m_DtmWrapper.GetPrintStream(type, typinfo)
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ' =============================================================================================
    '   property Icon provides the icon of a DTM
    ' =============================================================================================
    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareProjectNode.Icon
        Get
            ' An icon sent by the DTM through CallbackDtmWrapper_OnIcon takes precedence over the
            ' catalogue icon.
            Icon = Nothing
            If Not m_Icon Is Nothing Then
                Icon = m_Icon
            ElseIf Not m_CatalogueNode Is Nothing Then
                Icon = m_CatalogueNode.Icon
            End If
        End Get

    End Property

    ''' <summary>
    ''' Loads the DTM and returns its FDT object without changing the access count, unlike
    ''' GetObjectPointer, which must be paired with ReleaseObjectPointer.
    ''' </summary>
    Public ReadOnly Property ObjectPointer() As Object Implements PWID.IPACTwareProjectNode.ObjectPointer
        Get
            ObjectPointer = Nothing
            If CType(Me, PWID.IPACTwareProjectNode).ForceLoad() Then
                ' Only on Character FdtContainer
                ObjectPointer = m_DtmWrapper.FdtDtm
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unloaded nodes report the remembered state. A loaded DTM maps Connected to CONNECTEDOFFLINE,
    ''' otherwise NOCONNECTION, and Online overrides both with CONNECTEDONLINE. Any failure while
    ''' reading, such as a missing wrapper, yields UNKNOWN.
    ''' </summary>
    Public ReadOnly Property OnlineState() As PWID.PACTwareEnumNodeOnlineState Implements PWID.IPACTwareProjectNode.OnlineState
        Get
            If Not m_Loaded Then
                OnlineState = m_LastConnectState
                Exit Property
            End If

            Try
                If m_DtmWrapper.Connected Then
                    OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE
                Else
                    OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
                End If

                If m_DtmWrapper.Online Then
                    OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE
                End If

            Catch ex As Exception
                OnlineState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN
            End Try

        End Get
    End Property

    Public ReadOnly Property Parents() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Parents
        Get
            Parents = m_ParentsCol
        End Get
    End Property

    ''' <summary>
    ''' Live tagname while loaded, otherwise the value cached at the last read or save.
    ''' </summary>
    Public ReadOnly Property Tagname() As String Implements PWID.IPACTwareProjectNode.Tagname
        Get
            Dim tmpDtmWrapper As clsFdtDtm

            Tagname = ""
            Try
                TraceIn()

                tmpDtmWrapper = Me.m_DtmWrapper
                If m_Loaded And Not tmpDtmWrapper Is Nothing Then
                    Tagname = tmpDtmWrapper.Tagname
                Else
                    Tagname = m_LastTagname
                End If

                TraceOut()


            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Get
    End Property

    Private ReadOnly Property Comment2() As String Implements PWID.IPACTwareProjectNode.Comment
        Get
            Comment2 = m_Comment
        End Get
    End Property

    Public ReadOnly Property ChangeDate() As Date Implements PWID.IPACTwareProjectNode.ChangeDate
        Get
            ChangeDate = m_ChangeDate
        End Get
    End Property

    Public ReadOnly Property CreationDate() As Date Implements PWID.IPACTwareProjectNode.CreationDate
        Get
            CreationDate = m_CreationDate
        End Get
    End Property

    ''' <summary>
    ''' Runs garbage collection with this node passed in, then loads the DTM; False on failure or
    ''' when an earlier load failed.
    ''' </summary>
    Public Function ForceLoad() As Boolean Implements PWID.IPACTwareProjectNode.ForceLoad

        ForceLoad = False

        Try
            TraceIn()

            PWDOInt.DoGarbageCollection(Me)

            ForceLoad = LoadDTMWrapper(False)

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try


    End Function

    Public ReadOnly Property Loaded() As Boolean Implements PWID.IPACTwareProjectNode.Loaded
        Get
            Loaded = m_Loaded
        End Get
    End Property

    Public ReadOnly Property Typ() As PWID.PACTwareEnumProjectNodeTyp Implements PWID.IPACTwareProjectNode.Typ
        Get
            Typ = PWID.PACTwareEnumProjectNodeTyp.ID_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' Set in the constructor from the catalogue behavior; read by
    ''' UpdateDynamicChannelVisibleState.
    ''' </summary>
    Private m_DynamicVisible As Boolean = False

    ''' <summary>
    ''' A device node is always visible; assignments are ignored, and only channel visibility is
    ''' managed by UpdateDynamicChannelVisibleState.
    ''' </summary>
    Public Property Visible() As Boolean Implements PWID.IPACTwareProjectNode.Visible
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            'not activated
        End Set
    End Property

    ''' <summary>
    ''' While loaded, reads Address(True) from the wrapper; otherwise returns the value cached from
    ''' Address(False) at the last read or unload.
    ''' </summary>
    Public ReadOnly Property Address() As String Implements PWID.IPACTwareProjectNode3.Address
        Get
            Dim tmpDtmWrapper As clsFdtDtm

            Address = ""
            Try
                TraceIn()

                tmpDtmWrapper = Me.m_DtmWrapper
                If m_Loaded And Not tmpDtmWrapper Is Nothing Then
                    Address = tmpDtmWrapper.Address(True)
                Else
                    Address = m_LastAddress
                End If

                TraceOut()

            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Unlike AddEventSink, the result of the collection's Add is returned as it is, so a duplicate
    ''' is reported by the collection itself.
    ''' </summary>
    Public Function AddEventSink3(ByVal sink As PWID.IPACTwareProjectNodeEvents3) As Boolean Implements PWID.IPACTwareProjectNode3.AddEventSink3
        Dim desc As PWID.IPACTwareDescriptor
        AddEventSink3 = False
        Try
            TraceIn()
            If Not Me.IsDisposed Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                SyncLock m_CallbackCol3.SyncRoot
                    AddEventSink3 = m_CallbackCol3.Add(sink, desc.id)
                End SyncLock
            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' Unloaded nodes return the saved state; a loaded DTM refreshes its parameter variables first
    ''' and then reports m_DeviceChangeState.
    ''' </summary>
    Private ReadOnly Property GetDeviceChangeState2() As PWID.PACTwareEnumDeviceChangeState Implements PWID.IPACTwareProjectNode3.DeviceChangeState
        Get
            Dim receivedState As PWID.PACTwareEnumDeviceChangeState

            receivedState = m_LastDeviceChangeState

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If m_Loaded Then
                    m_DtmWrapper.TriggerParameterVariables(True)
                    receivedState = m_DeviceChangeState
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            Return receivedState

        End Get
    End Property

    Public ReadOnly Property ProjectNodeState() As PWID.PACTwareEnumProjectNodeState Implements PWID.IPACTwareProjectNode3.ProjectNodeState
        Get
            ' NotLoaded while no DTM is loaded.
            ProjectNodeState = PWID.PACTwareEnumProjectNodeState.STATE_NOTLOADED
            ' The wrapper is read once into a local, so a concurrent unload cannot change it
            ' between the check and the call.
            Dim dtm As clsFdtDtm = m_DtmWrapper
            If m_Loaded And Not dtm Is Nothing Then
                ProjectNodeState = dtm.OperationState
            End If
        End Get
    End Property

    ''' <summary>
    ''' Removes by descriptor id and returns the collection's result; a disposed node returns False.
    ''' </summary>
    Public Function RemoveEventSink3(ByVal sink As PWID.IPACTwareProjectNodeEvents3) As Boolean Implements PWID.IPACTwareProjectNode3.RemoveEventSink3
        Dim desc As PWID.IPACTwareDescriptor
        RemoveEventSink3 = False

        Try
            TraceIn()
            If Not Me.IsDisposed Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                SyncLock m_CallbackCol3.SyncRoot
                    RemoveEventSink3 = m_CallbackCol3.Remove(desc.id)
                End SyncLock
            End If

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' Loads the DTM and asks it to set the tagname. Sinks are notified in every case, with success
    ''' False and an empty old tagname when loading failed.
    ''' </summary>
    Public Function SetTagname(ByVal tagname As String) As Boolean Implements PWID.IPACTwareProjectNode3.SetTagname
        Dim oldtagname As String

        SetTagname = False
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                oldtagname = ""
                If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                    SetTagname = m_DtmWrapper.SetTagname(tagname, oldtagname)
                End If

                Me.DoOnSetTagname(oldtagname, tagname, SetTagname)

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Loads the DTM, raises its access count and runs garbage collection passing this node, then
    ''' returns the FDT object. Every successful call must be matched by ReleaseObjectPointer, or
    ''' the count stays raised.
    ''' </summary>
    Public Function IPACTwareProjectNode3_GetObjectPointer() As Object Implements PWID.IPACTwareProjectNode3.GetObjectPointer, PWID.IPACTwareProjectNode.GetObjectPointer
        Dim tmpdtmwrapper As clsFdtDtm
        IPACTwareProjectNode3_GetObjectPointer = Nothing
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                tmpdtmwrapper = DTMWrapper
                If Not tmpdtmwrapper Is Nothing Then
                    tmpdtmwrapper.AccessInc()
                    PWDOInt.DoGarbageCollection(Me)
                    'Loaded DTMs Cleaning Problem
                    'ver may be more than one instance of this interface is open so refcount>2
                    IPACTwareProjectNode3_GetObjectPointer = tmpdtmwrapper.FdtDtm
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    'Handles Method GetObjectPointer in interface IPACTwareProjectNode3 
    'Handles Method GetObjectPointer in interface IPACTwareProjectNode 

    Public Sub IPACTwareProjectNode3_ReleaseObjectPointer() Implements PWID.IPACTwareProjectNode3.ReleaseObjectPointer, PWID.IPACTwareProjectNode.ReleaseObjectPointer
        ' Lowers the access count of the current wrapper; with no wrapper loaded nothing happens,
        ' and a DTM is never loaded here.
        Dim tmpDtmwrapper As clsFdtDtm

        Try
            TraceIn()

            '*This should never be a problem cause of overloading problems during shutdown
            '*Do Not Load Dtms Via connterface!
            tmpDtmwrapper = Me.m_DtmWrapper

            If Not tmpDtmwrapper Is Nothing Then
                tmpDtmwrapper.AccessDec()
            End If


            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Sub

    Public ReadOnly Property DeviceName() As String Implements PWID.IPACTwareProjectNode.DeviceName
        Get
            Return m_DeviceName
        End Get
    End Property

    Public Event OnDeviceNameChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnDeviceNameChanged

    ''' <summary>
    ''' The event is raised on every assignment, even when the value is unchanged.
    ''' </summary>
    Private Property SortKey() As String Implements PWID.IPACTwareProjectNode.SortKey
        Get
            Return m_SortKey
        End Get
        Set(ByVal value As String)
            m_SortKey = value
            Using args As New PWUtil4.clsProjectNodeActionEventArgs(Me, True)
                RaiseEvent OnSortKeyChanged(Me, args)
            End Using
        End Set
    End Property

    Public Event OnSortKeyChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnSortKeyChanged

    Public Event OnPrivateDialogsEnabledChanged As PWID.ProjectNodeActionEventHandler Implements PWID.IPACTwareProjectNode.OnPrivateDialogsEnabledChanged

    Private m_PrivateDialogsEnabled As Boolean = True
    ''' <summary>
    ''' The value is kept even while unloaded, but it reaches the DTM only while one is loaded; the
    ''' change event is raised in both cases.
    ''' </summary>
    Public Property PrivateDialogsEnabled() As Boolean Implements PWID.IPACTwareProjectNode.PrivateDialogsEnabled
        Get
            Return m_PrivateDialogsEnabled
        End Get
        Set(ByVal value As Boolean)
            m_PrivateDialogsEnabled = value
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock
            Try
                If m_Loaded Then
                    PrivateDialogEnabled(Me, m_DtmWrapper.FdtDtm, value, "")
                End If
                Using tmpArgs As New PWUtil4.clsProjectNodeActionEventArgs(Me, True)
                    RaiseEvent OnPrivateDialogsEnabledChanged(Me, tmpArgs)
                End Using
            Catch ex As Exception
                Throw ex
            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Maps the diagnosis state to its icon; any value not listed shows the not-supported icon.
    ''' </summary>
    Private ReadOnly Property DiagnosisIcon() As System.Drawing.Icon Implements PWID.IPACTwareProjectNodeDiagnosis.Icon
        Get
            Select Case m_DiagnosisState
                Case PWID.PACTwareEnumProjectNodeDiagnosisState.CHECK_FUNCTION
                    Return clsDiagnosisIconsHelper.CheckFunction

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_ACTIVE
                    Return clsDiagnosisIconsHelper.DiagnosisActive

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE
                    Return clsDiagnosisIconsHelper.DiagnosisPassive

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.Failure
                    Return clsDiagnosisIconsHelper.Failure

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.MAINTENANCE_REQUIRED
                    Return clsDiagnosisIconsHelper.MaintenanceRequired

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED
                    Return clsDiagnosisIconsHelper.NotSupported

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.OUT_OF_SPECIFICATION
                    Return clsDiagnosisIconsHelper.OutOfSpecification

                Case Else
                    Return clsDiagnosisIconsHelper.NotSupported
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Plain storage with no event; DiagnosisIcon and StateText read it on demand.
    ''' </summary>
    Public Property State() As PWID.PACTwareEnumProjectNodeDiagnosisState Implements PWID.IPACTwareProjectNodeDiagnosis.State
        Get
            Return m_DiagnosisState
        End Get
        Set(ByVal value As PWID.PACTwareEnumProjectNodeDiagnosisState)
            m_DiagnosisState = value
        End Set
    End Property

    Public Property TimeStamp() As Date Implements PWID.IPACTwareProjectNodeDiagnosis.TimeStamp
        Get
            Return m_DiagnosisTimeStamp
        End Get
        Set(ByVal value As Date)
            m_DiagnosisTimeStamp = value
        End Set
    End Property

    ' =============================================================================================
    '   property StateText provides the string which can be displayed for dependent on which state the
    '   device is.
    ' =============================================================================================
    Public ReadOnly Property StateText() As String Implements PWID.IPACTwareProjectNodeDiagnosis.StateText
        Get
            ' Returns the localized text loaded by SetLanguageDiagnosisState; any unlisted state
            ' shows the not-supported text.
            Select Case m_DiagnosisState
                Case PWID.PACTwareEnumProjectNodeDiagnosisState.CHECK_FUNCTION
                    Return m_CheckFunctionText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_ACTIVE
                    Return m_ActiveText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE
                    Return m_PassiveText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.Failure
                    Return m_FailureText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.MAINTENANCE_REQUIRED
                    Return m_MaintenanceRequiredText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED
                    Return m_NotSupportedText

                Case PWID.PACTwareEnumProjectNodeDiagnosisState.OUT_OF_SPECIFICATION
                    Return m_OutOfSpecText

                Case Else
                    Return m_NotSupportedText
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the loaded DTM only; an unloaded node returns False and is not loaded for this
    ''' request. ItemListRequest and ReadRequest behave the same way.
    ''' </summary>
    Public Function CancelRequest(ByVal invokeId As String) As Boolean Implements PWID.IPACTwareProjectNodeDiagnosisFdt.CancelRequest
        Dim returnValue As Boolean = False
        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            Dim localDtmWrapper As clsFdtDtm = m_DtmWrapper
            If m_Loaded And Not (localDtmWrapper Is Nothing) Then
                returnValue = localDtmWrapper.DiagnosisFdt_CancelRequest(invokeId)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

        Return returnValue
    End Function

    Public Function ItemListRequest(ByVal invokeId As String) As Boolean Implements PWID.IPACTwareProjectNodeDiagnosisFdt.ItemListRequest
        Dim returnValue As Boolean = False
        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            Dim localDtmWrapper As clsFdtDtm = m_DtmWrapper
            If m_Loaded And Not (localDtmWrapper Is Nothing) Then
                returnValue = localDtmWrapper.DiagnosisFdt_ItemListRequest(invokeId)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

        Return returnValue
    End Function

    Public Function ReadRequest(ByVal itemSelectionList As String, ByVal invokeId As String) As Boolean Implements PWID.IPACTwareProjectNodeDiagnosisFdt.ReadRequest
        Dim returnValue As Boolean = False
        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock

        Try
            Dim localDtmWrapper As clsFdtDtm = m_DtmWrapper
            If m_Loaded And Not (localDtmWrapper Is Nothing) Then
                returnValue = localDtmWrapper.DiagnosisFdt_ReadRequest(itemSelectionList, invokeId)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Cancels the DTM's current action only when one is loaded; returns False otherwise.
    ''' </summary>
    Public Function Cancel() As Boolean Implements PWID.IPACTwareProjectNodeInt.Cancel
        Dim tmpDtmWrapper As clsFdtDtm

        Cancel = False
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                tmpDtmWrapper = Me.m_DtmWrapper
                If m_Loaded And Not tmpDtmWrapper Is Nothing Then
                    Cancel = tmpDtmWrapper.Cancel
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Loads the DTM if needed; menu types other than main, additional and print return Nothing.
    ''' </summary>
    Public Function GetMenu(ByVal type As PWID.PACTwareEnumMenuTyp) As PWID.IPACTwareMenu Implements PWID.IPACTwareProjectNodeInt.GetMenu
        GetMenu = Nothing
        Try

            TraceIn()
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                    Select Case type
                        Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN
                            GetMenu = m_DtmWrapper.GetStandardMenu(Nothing)

                        Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL
                            GetMenu = m_DtmWrapper.GetAdditionalMenu

                        Case PWID.PACTwareEnumMenuTyp.ID_MENU_DEVICE_PRINT
                            GetMenu = m_DtmWrapper.GetPrintMenu

                        Case Else
                    End Select
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Duplicates are ignored silently and the call still returns True, cast to Object.
    ''' </summary>
    Public Function IPACTwareProjectNodeInt_AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.AddEventSink
        Dim desc As PWID.IPACTwareDescriptor
        IPACTwareProjectNodeInt_AddEventSink = False
        Try
            TraceIn()

            desc = CType(sink, PWID.IPACTwareDescriptor)
            Try
                SyncLock m_CallbackIntCol.SyncRoot
                    m_CallbackIntCol.Add(sink, desc.id)
                End SyncLock
            Catch ex As Exception
                'Object already added
            End Try

            IPACTwareProjectNodeInt_AddEventSink = True
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Removes by descriptor id; an unknown id returns False.
    ''' </summary>
    Public Function IPACTwareProjectNodeInt_RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeIntEvents) As Object Implements PWID.IPACTwareProjectNodeInt.RemoveEventSink
        Dim desc As PWID.IPACTwareDescriptor
        IPACTwareProjectNodeInt_RemoveEventSink = False
        Try
            TraceIn()

            If Not Me.IsDisposed Then
                desc = CType(sink, PWID.IPACTwareDescriptor)
                Try
                    SyncLock m_CallbackIntCol.SyncRoot
                        m_CallbackIntCol.Remove(desc.id)
                    End SyncLock
                    IPACTwareProjectNodeInt_RemoveEventSink = True
                Catch ex As Exception
                    'Eventobject not found
                End Try
            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

#Region "Nodeint"

    ''' <summary>
    ''' When the DTM is not loaded and PWDOInt.LoadDTMOnConnect is off, only the remembered state
    ''' moves to CONNECTEDOFFLINE, provided it was at or below NOCONNECTION in the enumeration
    ''' order. Sinks are told, and LoadDTMWrapper later connects the DTM when it loads. Otherwise
    ''' the DTM is loaded and connected through PerformConnect.
    ''' </summary>
    Public Function Connect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Connect

        'Not accessable in FDT
        Connect = False
        Try
            TraceIn()
            Dim loadAndConnect As Boolean = True

            If Not m_Loaded And Not PWDOInt.LoadDTMOnConnect Then
                loadAndConnect = False
                If m_LastConnectState <= PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION Then
                    m_LastConnectState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE
                    UpdateOnlineState()
                    DoOnConnect(True)
                    Connect = True
                End If
            End If

            'calls ForceLoad 
            'forces to load the datas
            If loadAndConnect Then
                If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                    Connect = PerformConnect()
                End If
            End If

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' Always the shared PWDO device object, independent of this node.
    ''' </summary>
    Public ReadOnly Property DeviceObject() As PWID.IPACTwareDevice Implements PWID.IPACTwareProjectNodeInt.DeviceObject
        Get
            'Not accessable in FDT
            DeviceObject = PWDO
        End Get
    End Property

    ''' <summary>
    ''' When unloaded, only a remembered CONNECTEDOFFLINE state is cleared and reported as a
    ''' successful disconnect; any other state returns False silently. When loaded, the DTM
    ''' disconnects, and only a failed attempt raises DoOnDisconnect here.
    ''' </summary>
    Public Function Disconnect() As Boolean Implements PWID.IPACTwareProjectNodeInt.Disconnect
        'Not accessable in FDT
        Disconnect = False
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If Not m_Loaded Then
                    If m_LastConnectState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE Then
                        m_LastConnectState = PWID.PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
                        Me.UpdateOnlineState()
                        Disconnect = True
                        Me.DoOnDisconnect(Disconnect)
                    End If
                Else
                    If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                        Disconnect = m_DtmWrapper.Disconnect(False)
                    End If
                    If Not Disconnect Then
                        Me.DoOnDisconnect(Disconnect)
                    End If
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
            Disconnect = False
        End Try
    End Function


    ''' <summary>
    ''' Refused while a DTM function call started by DoInvokeFunction is active; otherwise loads the
    ''' DTM and starts the download.
    ''' </summary>
    Public Function Download() As Boolean Implements PWID.IPACTwareProjectNodeInt.Download
        'Not accessable in FDT
        Download = False
        Try

            TraceIn()
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If m_InvokedFunctionId = "" Then
                    If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                        Download = m_DtmWrapper.StartDownload
                    End If
                Else
                    ShowData(PROT_ERROR, "Invoke function active!", Me)
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Same rules as Download, starting an upload instead.
    ''' </summary>
    Public Function Upload() As Boolean Implements PWID.IPACTwareProjectNodeInt.Upload
        'Not accessable in FDT
        Upload = False
        Try
            TraceIn()
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If m_InvokedFunctionId = "" Then
                    If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                        Upload = m_DtmWrapper.StartUpload
                    End If
                Else
                    ShowData(PROT_ERROR, "Invoke function active!", Me)
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string without starting anything.
    ''' </summary>
    Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNodeInt.StartApplication
        'Not accessable in FDT
        StartApplication = ""
        Try
            TraceIn()

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' Always reports success without further action; StartProjectDownload does the same.
    ''' </summary>
    Public Function EndProjectDownload() As Boolean Implements PWID.IPACTwareProjectNodeInt.EndProjectDownload
        'Not accessable in FDT
        EndProjectDownload = False
        Try
            TraceIn()

            EndProjectDownload = True
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    Public Function StartProjectDownload() As Boolean Implements PWID.IPACTwareProjectNodeInt.StartProjectDownload
        'Not accessable in FDT
        StartProjectDownload = False
        Try
            TraceIn()

            StartProjectDownload = True
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' Returns False without any action; FunctionAvailable does the same.
    ''' </summary>
    Public Function TerminateApplication(ByVal refid As String) As Object Implements PWID.IPACTwareProjectNodeInt.TerminateApplication
        'Not accessable in FDT
        TerminateApplication = False
        Try
            TraceIn()


            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    Public Function FunctionAvailable(ByVal typ As PWID.PACTwareEnumNodeFunction) As Object Implements PWID.IPACTwareProjectNodeInt.FunctionAvailable
        'Not accessable in FDT
        FunctionAvailable = False
        Try
            TraceIn()

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function


#End Region

    ''' <summary>
    ''' A typinfo containing "##||##" always selects the channel parameter control. Edit requests
    ''' load the DTM and use the parameter control when it offers an edit UI, otherwise the
    ''' properties control. User-defined requests pick the scan list or the show/hide control, or
    ''' pass the request to the first parent as IPWFDTConnector. Any other type gets the parameter
    ''' control, and errors end in an empty string.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        GetUserInterfaceProgId = ""
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If InStr(typinfo, "##||##") > 0 Then
                    GetUserInterfaceProgId = CCTRL_CHANNELPARAMETER
                Else
                    'Security problem do not accept other object interfaces like PW.PACTwareEnumUserinterfaceTyp.DtmInstance
                    Select Case typ
                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_EDIT
                            'Parameter Edit Button
                            If CType(Me, PWID.IPACTwareProjectNode).ForceLoad Then
                                If m_DtmWrapper.GetEditUi <> "" Then
                                    GetUserInterfaceProgId = CCTRL_PARAMETER
                                End If
                            End If

                            'Has the Dtm no builtin UI
                            If GetUserInterfaceProgId = "" Then
                                GetUserInterfaceProgId = CCTRL_PROPERTIES
                            End If

                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES
                            GetUserInterfaceProgId = CCTRL_PROPERTIES

                        Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                            Select Case typinfo
                                Case CSCANLIST
                                    GetUserInterfaceProgId = CCTRL_SCANLIST

                                Case CCHANNEL_HIDE, CCHANNEL_SHOW
                                    GetUserInterfaceProgId = CCTRL_SHOWHIDECHANNEL
                                Case Else
                                    GetUserInterfaceProgId = CType(m_ParentsCol.Item(1), PWFDTCONNECTOR.IPWFDTConnector).GetUserInterfaceProgId(Me, typ, typinfo)
                            End Select

                        Case Else
                            GetUserInterfaceProgId = CCTRL_PARAMETER
                    End Select
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Returns the persistent dataset format.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DataSetFormat() As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwarePersistentDataInfo.DataSetFormat
        Get
            ' Set from the saved DatasetId on construction, or from the catalogue node when the
            ' DTM data is last saved.
            DataSetFormat = m_PersistentDatasetFormat
        End Get
    End Property

    ''' <summary>
    ''' Reads the DTM bytes from the temporary dataset file, preferring DtmDataStream over DtmData;
    ''' Nothing when no file exists or neither key is present.
    ''' </summary>
    Public ReadOnly Property DevicePersistentData() As Byte() Implements PWID.IPACTwarePersistentDataInfo.DevicePersistentData
        Get
            Dim tmpPersistentData() As Byte = Nothing

            ' If New Architecture save new persistent string else keep PW40 Kompatiblity 
            If m_PersistentDataFile = "" Then
                DevicePersistentData = tmpPersistentData
                Exit Property
            End If

            Using tmpstream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(GetPersistentData))
                Using reader = New PWUtil4.Resources.PWDataReader(tmpstream, True)
                    If Not reader.GetValue("DtmDataStream", tmpPersistentData) Then
                        reader.GetValue("DtmData", tmpPersistentData)
                    End If
                End Using
            End Using

            DevicePersistentData = tmpPersistentData
        End Get
    End Property

    'Handles Method GetData in interface IPACTwareProjectNode 
    'Handles Method GetData in interface IPACTwarePersistentData 
    'Technical interface function doesn't parameter data is stored into a file managed by PW.dll
    Public Function GetData(ByVal resetchangeflag As Boolean) As String Implements PWID.IPACTwarePersistentDataInfo.GetData
        ' While loaded, builds a fresh dataset, which also replaces the temporary file, and with
        ' resetchangeflag lets the DTM refresh its state afterwards. While unloaded, returns the
        ' file content and, when resetting, marks the node PERSISTENTLOADED directly without
        ' notifying sinks. With neither a loaded DTM nor a file, the result is an empty string.
        GetData = ""
        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                If m_Initialised Then
                    'Reset changeflag
                    If resetchangeflag Then
                        m_CommentChanged = False
                        m_PersistentDataChanged = False
                    End If

                    'Returns the persistent data of dtm and of node
                    If m_Loaded Then
                        GetData = CreatePersistentDataSet()
                        If resetchangeflag And m_Loaded Then
                            m_DtmWrapper.TriggerParameterVariables(True)
                        End If
                    ElseIf m_PersistentDataFile <> "" Then
                        GetData = GetPersistentData()
                        If resetchangeflag Then
                            m_ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTLOADED
                        End If
                    End If

                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' Only PERSISTENTMODIFIED counts as changed; a transient change alone does not.
    ''' </summary>
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            Changed = (m_ChangeState = PWID.PACTwareEnumNodeChangeState.ID_PSTATE_PERSISTENTMODIFIED)
        End Get
    End Property

    ''' <summary>
    ''' Equivalent to GetData(True): the saved data is returned and the change flags are cleared.
    ''' </summary>
    Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData
        GetData = GetData(True)
    End Function

    ''' <summary>
    ''' Always grants the lock; no state is kept.
    ''' </summary>
    Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        LockData = False
        Try
            TraceIn()

            LockData = True

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Function

    ''' <summary>
    ''' A node without a parent reports the shared PWDO object as its parent.
    ''' </summary>
    Private ReadOnly Property ParentNode2() As PWID.IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
        Get
            If m_ParentsCol.Count = 0 Then
                ParentNode2 = PWDO
            Else
                ParentNode2 = m_ParentsCol.Item(1)
            End If
        End Get
    End Property

    'Handles Method SetData in interface IPACTwareProjectNode 
    'Handles Method SetData in interface IPACTwarePersistentData 
    Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
        ' Incoming data is ignored; node data reaches this class only through the constructor.
        Try
            TraceIn()



            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Returns False, the default value, since nothing assigns a result.
    ''' </summary>
    Public Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData
        Try
            TraceIn()


            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Function

    ''' <summary>
    ''' With disposing, the order is: temporary file, release of the block on the owning device set
    ''' in DeleteDTMWrapper, removal from the parent and from PWDB, wrapper disposal, selection
    ''' reset, synchronizer hand-back, node stack removal. Only if all of this succeeds are
    ''' references cleared and True returned. Without disposing, the references are cleared straight
    ''' away.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim tmpParentNode As PWID.IPACTwareProjectNode
        Dim cleanShutDown As Boolean = False

        ' The IPACTwareCatalogueNode is called within an object instance of interface IBASE but pointing to an instance of clsCatalogNode. So in the reference counting main dispose is already called (loss of dispose registration).
        ' Cause of the UDT Interfaces and the need of the reference counting, Dispose must be cleand
        If disposing Then
            Try
                ' During delete Dtm's the Reference Counter must clean up the FDT HOST.

                KillPersistentData()

                ' The parent is resolved exactly as in DeleteDTMWrapper, so the same device node
                ' is unblocked; the clamp in GarbageCollectionBlocked keeps a device that was
                ' never blocked at zero.
                tmpParentNode = m_ParentNode
                If (TypeOf tmpParentNode Is clsProjectNodeChannel) AndAlso (Not m_ParentNode Is Nothing AndAlso Not m_ParentNode.Parents Is Nothing AndAlso m_ParentNode.Parents.Count > 0) Then
                    tmpParentNode = m_ParentNode.Parents.Item(1)
                End If
                If TypeOf tmpParentNode Is clsProjectNode Then
                    CType(tmpParentNode, clsProjectNode).GarbageCollectionBlocked = False
                End If

                If TypeOf m_ParentNode Is PWID.IPACTwareProjectNodeTopology Then
                    CType(m_ParentNode, PWID.IPACTwareProjectNodeTopology).OnRemoveChild(Me)
                End If

                If Not PWDB Is Nothing Then
                    PWDB.RemovePersistentObject(Me)
                End If

                If Not m_DtmWrapper Is Nothing Then
                    m_DtmWrapper.Dispose()
                End If

                If Not PWBO Is Nothing Then
                    If PWBO.SelectedProjectNode Is Me Then
                        PWBO.SelectedProjectNode = Nothing
                    End If
                End If

                If Not m_Synchronizer Is Nothing Then
                    If Not PWDOInt Is Nothing Then
                        PWDOInt.MarkSynchronizerAsDisposable(m_Synchronizer)
                    End If
                    m_Synchronizer = Nothing
                End If

                If Not PWDOInt Is Nothing Then
                    PWDOInt.StackRemoveNode(Me)
                End If

                cleanShutDown = True

            Catch ex As Exception
                ' After a failure the references stay in place and False is returned, while
                ' m_Initialised is still cleared below.
                ShowExeption(ex)
            End Try
        Else
            ' Object Is already disposed
            cleanShutDown = True
        End If

        If cleanShutDown Then
            Try
                If Not PWBOLog Is Nothing Then
                    ShowData(PROT_INFO, "clsProjectNode.Dispose " & m_SystemTag, Me)
                End If

            Catch ex As Exception
            End Try

            m_CallbackIntCol = Nothing
            m_CallbackCol = Nothing
            m_CallbackCol3 = Nothing
            m_PersDataCol = Nothing

            m_ChildCol = Nothing

            m_ParentsCol = Nothing
            m_ParentNode = Nothing

            m_CatalogueNode = Nothing

            m_Synchronizer = Nothing
            m_DiagnosisKernel = Nothing

            m_DtmWrapper = Nothing 'Security Problem with DtmWrapper (ByVal)
            m_Loaded = False
        End If

        m_Initialised = False
        Return cleanShutDown
    End Function

    'CALLBACK from DtmWrapper
    'Security problem Callback from DtmWrapper is not allowed cause of Lock in PWDOInt
    'Callback is lost cause the Object is deleted await next message to PWDO
    'Callbacks are thread aware so deadlock detection would be obvious

    Friend Sub CallbackIDtmEvents2_OnStateChanged(ByVal xmldoc As String)
        'Security problem Basevariable could be a delegate
        If Me.IsDisposed Then Exit Sub
        ' Reads the FDT state machine value from the DTM's state transition document.
        ' "communicationSet" and "online" also update the online state, with False and True
        ' respectively, while "goingOnline" and "goingOffline" only set the operation state. Any
        ' other value, or none, is ignored; for example "online" sets STATE_ONLINE and starts an
        ' online state update with True.
        Dim operationState As PWID.PACTwareEnumProjectNodeState
        Dim currentState As String

        Dim tmpXml As New PWUtil4.clsXml
        tmpXml.XmlStream = xmldoc
        currentState = tmpXml.GetInformation("x:FDT/x:DtmStateTransition/x:CurrentState/fdt:dtmStateMachine")

        If currentState <> "" Then
            Select Case currentState
                Case "communicationSet"
                    operationState = PWID.PACTwareEnumProjectNodeState.STATE_COMMUNICATIONSET
                    CallbackIDtmEvents_OnOnlineStateChanged(False)
                Case "goingOnline"
                    operationState = PWID.PACTwareEnumProjectNodeState.STATE_GOINGONLINE
                Case "goingOffline"
                    operationState = PWID.PACTwareEnumProjectNodeState.STATE_GOINGOFFLINE
                Case "online"
                    operationState = PWID.PACTwareEnumProjectNodeState.STATE_ONLINE
                    CallbackIDtmEvents_OnOnlineStateChanged(True)
                Case Else
                    currentState = ""
            End Select
        End If

        If currentState <> "" Then
            Dim tmpDtmWrapper As clsFdtDtm
            tmpDtmWrapper = m_DtmWrapper
            If Not tmpDtmWrapper Is Nothing Then
                tmpDtmWrapper.SetOperationState(operationState)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes the download result to the live wrapper; it is dropped when no wrapper is loaded.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnDownloadFinished(ByVal invokeid As String, ByVal success As Boolean)
        If Me.IsDisposed Then Exit Sub

        Dim tmpDtmWrapper As clsFdtDtm
        tmpDtmWrapper = m_DtmWrapper

        If Not tmpDtmWrapper Is Nothing Then
            tmpDtmWrapper.OnDownloadFinished(invokeid, success)
        End If
    End Sub


    ''' <summary>
    ''' Lets the live wrapper re-read the DTM's function list; nothing happens while unloaded.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnFunctionChanged()
        If Me.IsDisposed Then Exit Sub

        Dim tmpDtmWrapper As clsFdtDtm
        tmpDtmWrapper = m_DtmWrapper

        If Not tmpDtmWrapper Is Nothing Then
            tmpDtmWrapper.SetDtmFunctions()
        End If
    End Sub


    'Threadaware
    Private Sub AsyncCallbackIDtmEvents_OnOnlineStateChanged(ByVal onlineState As Boolean)
        ' Runs on the GUI thread after CallbackIDtmEvents_OnOnlineStateChanged. It refreshes
        ' parameter variables before setting Online, so the online change is applied after the
        ' refresh.
        Dim tmpDtmWrapper As clsFdtDtm
        If Me.IsDisposed Then Exit Sub


        Try
            TraceIn()

            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount += 1
            End SyncLock

            Try
                tmpDtmWrapper = m_DtmWrapper

                If Not tmpDtmWrapper Is Nothing Then

                    tmpDtmWrapper.TriggerParameterVariables(True)
                    tmpDtmWrapper.Online = onlineState
                End If

            Catch ex As Exception
                Throw ex

            Finally
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount -= 1
                End SyncLock
            End Try

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Dropped when no wrapper is loaded; otherwise the update is handed to
    ''' PWDOInt.GuiThreadBeginInvoke and this call does not wait for it.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnOnlineStateChanged(ByVal onlineState As Boolean)
        If Me.IsDisposed Then Exit Sub

        'Character safe
        If Not m_DtmWrapper Is Nothing Then
            PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackIDtmEvents_OnOnlineStateChangedDelegate(AddressOf AsyncCallbackIDtmEvents_OnOnlineStateChanged), onlineState)
        End If

    End Sub

    'Threadaware
    Private Sub AsyncCallbackIDtmEvents_OnParameterChanged(ByVal parameter As String)
        ' Runs on the GUI thread. It refreshes this DTM's parameter variables and, when the DTM is
        ' attached to its parent, tells the owning device DTM (the parent, or the parent's parent
        ' under a channel) through OnChildParameterChanged. That device DTM is fetched with
        ' GetDtmForSystemTag, which may load it and raises its access count, and is released again
        ' right after, also when it does not implement IFdtEvents.
        Dim tmpDtmWrapper As clsFdtDtm

        If Me.IsDisposed Then Exit Sub

        Try
            TraceIn()

            If Not Me.IsDisposed Then
                SyncLock m_DtmWrapperLock
                    m_GarbageCollectionBlockedCount += 1
                End SyncLock

                'Use an asyn Callback could be triggered from a nontriggable Dtm thread.
                Try
                    tmpDtmWrapper = m_DtmWrapper

                    If Not tmpDtmWrapper Is Nothing Then
                        'Real update of a parameter of a Dtm characteristic kernel of a modal DTM
                        tmpDtmWrapper.TriggerParameterVariables(True)
                        If m_ChildConnectedWithParent Then
                            'Call Childparameterchanged of a modal channeldtm to refresh channelstate
                            Dim tmpParentNodeFdtCommunication As Object
                            Dim prParentNode As PWID.IPACTwareProjectNode = Nothing

                            '2 times If with seperate Then Structure is meant so (and NO ELSEIF)!
                            If Me.Parents.Count > 0 Then
                                prParentNode = Me.Parents.Item(1)

                                If TypeOf prParentNode Is clsProjectNodeChannel Then
                                    If prParentNode.Parents.Count > 0 Then
                                        prParentNode = prParentNode.Parents.Item(1)
                                    Else
                                        prParentNode = Nothing
                                    End If
                                End If
                            End If

                            If Not TypeOf prParentNode Is clsProjectNode Then
                                prParentNode = Nothing
                            End If

                            If Not prParentNode Is Nothing Then
                                tmpParentNodeFdtCommunication = CType(prParentNode, clsProjectNode).CallbackIFdtTopology_GetDtmForSystemTag
                                'It's a Modal DtmManager yes
                                If TypeOf tmpParentNodeFdtCommunication Is Jigfdt.Fdt100.IFdtEvents Then
                                    modFdtCall.OnChildParameterChanged(Me, tmpParentNodeFdtCommunication, m_SystemTag, "")
                                End If
                                CType(prParentNode, clsProjectNode).CallbackIFdtTopology_ReleaseDtmForSystemTag()
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Throw ex

                Finally
                    SyncLock m_DtmWrapperLock
                        m_GarbageCollectionBlockedCount -= 1
                    End SyncLock
                End Try

            End If
            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Dropped when no wrapper is loaded; otherwise the work is posted to the GUI thread, where
    ''' AsyncCallbackIDtmEvents_OnParameterChanged does it.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnParameterChanged(ByVal parameter As String)
        If Me.IsDisposed Then Exit Sub

        'Character safe
        If Not m_DtmWrapper Is Nothing Then
            PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackIDtmEvents_OnParameterChangedDelegate(AddressOf AsyncCallbackIDtmEvents_OnParameterChanged), parameter)
        End If

    End Sub

    ''' <summary>
    ''' Opens the print window for this node with a typinfo of CCLASSID_WND_PRINTDEVICE, "0" and the
    ''' function call joined by "|".
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnPrint(ByVal functionCall As String)

        If Me.IsDisposed Then Exit Sub

        If Not m_DtmWrapper Is Nothing Then
            PWPOUiKernel.ShowWindow(CType(Me, PWID.IPACTwareDescriptor), PWID.PACTwareEnumUserinterfaceType.PW_FRM_DEVICEDEFINED, CCLASSID_WND_PRINTDEVICE & "|" & 0 & "|" & functionCall)
        End If

    End Sub

    'threadaware
    'define delegate for callback

    Friend Sub AsyncCallbackIDtmEvents_OnProgress(ByVal title As String, ByVal percent As Short, ByVal Show As Boolean)

        ' GUI thread part of CallbackIDtmEvents_OnProgress; forwards the progress to the live
        ' wrapper, if any.
        If Me.IsDisposed Then Exit Sub

        Dim tmpDtmWrapper As clsFdtDtm

        Try
            TraceIn()

            tmpDtmWrapper = m_DtmWrapper

            If Not tmpDtmWrapper Is Nothing Then
                tmpDtmWrapper.OnProgress(title, percent, Show)
            End If

            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Posted to the GUI thread only while a wrapper is loaded.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnProgress(ByVal title As String, ByVal percent As Short, ByVal Show As Boolean)

        If Me.IsDisposed Then Exit Sub

        'Character safe
        'Uses Delegate pattern
        If Not m_DtmWrapper Is Nothing Then
            PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackIDtmEvents_OnProgressDelegate(AddressOf AsyncCallbackIDtmEvents_OnProgress), title, percent, Show)
        End If

    End Sub

    ''' <summary>
    ''' Passes the upload result to the live wrapper; it is dropped while unloaded.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnUploadFinished(ByVal invokeid As String, ByVal success As Boolean)
        If Me.IsDisposed Then Exit Sub

        Dim tmpDtmWrapper As clsFdtDtm
        tmpDtmWrapper = m_DtmWrapper

        If Not tmpDtmWrapper Is Nothing Then
            tmpDtmWrapper.OnUploadFinished(invokeid, success)
        End If

    End Sub

    ''' <summary>
    ''' Only the id stored by DoInvokeFunction, compared as an exact string, ends the active call;
    ''' any other id is ignored and the success flag is not used.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnInvokedFunctionFinished(ByVal invokeid As String, ByVal success As Boolean)
        'Only result is not used! Invokedfunctionid is longer needed
        If invokeid = m_InvokedFunctionId Then
            m_InvokedFunctionId = ""
            FDTContainer.RemoveInvokeFunction(invokeid)
        End If
    End Sub

    ''' <summary>
    ''' The DTM application started under invokeid has closed: it leaves the wrapper's list (GUI thread).
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnApplicationClosed(ByVal invokeid As String)
        ' Runs the removal on the GUI thread and reads the wrapper again there, because it may
        ' have been unloaded meanwhile. The loop runs backwards so removing an entry does not skip
        ' the next one, and ids match without braces and case-insensitively, so "{ab}" matches
        ' "AB".
        If Me.IsDisposed Or m_DtmWrapper Is Nothing Then Exit Sub
        PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackOnApplicationClosed(
            Sub()
                Dim tmpDtmWrapper As clsFdtDtm = m_DtmWrapper
                If tmpDtmWrapper Is Nothing Then Exit Sub
                For i As Integer = tmpDtmWrapper.ApplicationCol.Count To 1 Step -1
                    Dim app As clsApplicationDataSet = CType(tmpDtmWrapper.ApplicationCol.Item(i, Nothing), clsApplicationDataSet)
                    If String.Compare(RemoveBraces(app.Id), RemoveBraces(invokeid), True) = 0 Then tmpDtmWrapper.RemoveApplication(app.Id)
                Next
            End Sub))
    End Sub

    ''' <summary>
    ''' The DTM is ready to be released: the wrapper being unloaded (or the loaded one) finishes the
    ''' release on the GUI thread.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnPreparedToRelease()
        ' A wrapper that is being unloaded takes precedence over the live one, so the release
        ' completes for the instance that asked for it.
        If Me.IsDisposed Then Exit Sub
        Dim tmpDtmWrapper As clsFdtDtm = If(m_DtmWrapperGarbageCollect, m_DtmWrapper)
        If Not tmpDtmWrapper Is Nothing Then
            PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackOnPreparedToRelease(AddressOf tmpDtmWrapper.OnPreparedToRelease))
        End If
    End Sub

    ''' <summary>
    ''' The DTM is ready to give up its communication: the release runs on the GUI thread.
    ''' </summary>
    Friend Sub CallbackIDtmEvents_OnPreparedToReleaseCommunication()
        ' The communication release is posted to the GUI thread with force False, and only while a
        ' live wrapper exists.
        If Me.IsDisposed Then Exit Sub
        Dim tmpDtmWrapper As clsFdtDtm = m_DtmWrapper
        If Not tmpDtmWrapper Is Nothing Then
            PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackReleaseCommunication(AddressOf tmpDtmWrapper.ReleaseCommunication), False)
        End If
    End Sub

    ''' <summary>
    ''' Delegate used to post AsyncCallbackIFdtContainer_SaveRequest to the GUI thread.
    ''' </summary>
    Private Delegate Sub AsyncCallbackIDtmEvents_SaveRequestDelegate()

    'Security Problem Udt interfaces not allowed
    'On server AsyncCallbackIDtmEvents_SaveRequestDelegae have to go
    'on client RaiseEvent is required event variables must be explicite
    Private Sub AsyncCallbackIFdtContainer_SaveRequest()
        ' Saves through the wrapper being unloaded when one exists, otherwise through the live
        ' one; parameter variables are refreshed first so the save sees current values.
        If Me.IsDisposed Then Exit Sub

        Dim tmpDtmWrapper As clsFdtDtm

        Try
            TraceIn()

            'Save both PW and Dtm
            tmpDtmWrapper = Nothing
            If Not m_DtmWrapperGarbageCollect Is Nothing Then
                tmpDtmWrapper = m_DtmWrapperGarbageCollect
            Else
                tmpDtmWrapper = m_DtmWrapper
            End If

            If Not tmpDtmWrapper Is Nothing Then
                tmpDtmWrapper.TriggerParameterVariables(True)

                modFdtCall.SaveRequest(Me, tmpDtmWrapper, "") 'Security Problem with DtmWrapper (ByVal)
            End If


            TraceOut()

        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when a live wrapper exists. Normally the save is posted to the GUI thread;
    ''' while the wrapper is preparing to release, it runs immediately in this call instead.
    ''' </summary>
    Friend Function CallbackIFdtContainer_SaveRequest() As Boolean
        Dim tmpDtmWrapper As clsFdtDtm = Nothing
        CallbackIFdtContainer_SaveRequest = False

        If Me.IsDisposed Then Exit Function

        tmpDtmWrapper = m_DtmWrapper
        If Not tmpDtmWrapper Is Nothing Then
            If Not tmpDtmWrapper.PrepareToReleaseActive Then
                PWDOInt.GuiThreadBeginInvoke(New AsyncCallbackIDtmEvents_SaveRequestDelegate(AddressOf AsyncCallbackIFdtContainer_SaveRequest), Nothing)
            Else
                'OnProgress Callback
                AsyncCallbackIFdtContainer_SaveRequest()
            End If
            CallbackIFdtContainer_SaveRequest = True
        End If


    End Function

    ''' <summary>
    ''' Refer to the FDT specification for general semantics.
    ''' IFDTTopology.GetDtmForSystemTag()
    ''' This method increments a DTM reference count and provides an IDtm interface pointer to the caller.
    ''' Prerequisites
    '''     - The DTM is instantiated.
    ''' Post requisites
    '''     - The reference count is incremented.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function CallbackIFdtTopology_GetDtmForSystemTag() As Jigfdt.Fdt100.IDtm
        ' Garbage collection runs first, then the DTM is loaded if needed. The access count is
        ' raised only when an FDT object is returned, so callers must call
        ' CallbackIFdtTopology_ReleaseDtmForSystemTag only after a non-Nothing result.
        Dim returnValue As Jigfdt.Fdt100.IDtm = Nothing
        SyncLock m_DtmWrapperLock
            m_GarbageCollectionBlockedCount += 1
        End SyncLock
        Try
            ' instantiate dtm wrapper if not already done
            PWDOInt.DoGarbageCollection(Me)

            If LoadDTMWrapper(False) Then
                returnValue = m_DtmWrapper.FdtDtm
                If Not returnValue Is Nothing Then
                    m_DtmWrapper.AccessInc()
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            SyncLock m_DtmWrapperLock
                m_GarbageCollectionBlockedCount -= 1
            End SyncLock
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Refer to the FDT specification for general semantics.
    ''' IFdtTopology.ReleaseDtmForSystemTag()
    ''' The reference count is decremented.
    ''' Prerequisites
    '''     - The reference count was incremented in a call of IFdtTopology.GetDtmForSystemTag().
    ''' Post requisites
    '''     - The reference count is decremented.
    '''     - If the reference count is zero, the DTM can be removed anytime.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function CallbackIFdtTopology_ReleaseDtmForSystemTag() As Boolean
        ' When the access count of the live wrapper drops to zero, a global garbage collection
        ' pass is started; the call always returns True, even without a wrapper.
        Dim tmpDtmWrapper As clsFdtDtm = m_DtmWrapper
        If Not tmpDtmWrapper Is Nothing Then
            If (tmpDtmWrapper.AccessDec() = 0) Then
                PWDOInt.DoGarbageCollection(Nothing)
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Replaces the shown device name and raises OnDeviceNameChanged.
    ''' </summary>
    Friend Sub CallbackDtmWrapper_OnDeviceName(ByVal newdevicename As String)
        If Me.IsDisposed Then Exit Sub
        m_DeviceName = newdevicename
        Using tmpArgs As New PWUtil4.clsProjectNodeActionEventArgs(Me, True)
            RaiseEvent OnDeviceNameChanged(Me, tmpArgs)
        End Using
    End Sub

    ''' <summary>
    ''' Forwards the operation state change to every IPACTwareProjectNodeEvents3 sink through its
    ''' OnProejctNodeState method.
    ''' </summary>
    Friend Sub CallbackDtmWrapper_OnProjectNodeState(ByVal oldstate As PWID.PACTwareEnumProjectNodeState, ByVal newstate As PWID.PACTwareEnumProjectNodeState)
        If Me.IsDisposed Then Exit Sub
        Dim tmpObjectCol As PWUtil4.clsCollection
        If Not Me.IsDisposed Then
            SyncLock m_CallbackCol3.SyncRoot

                tmpObjectCol = CType(m_CallbackCol3.Clone, PWUtil4.clsCollection)
            End SyncLock
            For Each tmpObject As PWID.IPACTwareProjectNodeEvents3 In tmpObjectCol
                tmpObject.OnProejctNodeState(Me, oldstate, newstate)
            Next
            tmpObjectCol = Nothing
        End If
    End Sub

    ''' <summary>
    ''' False means the live DTM is gone: the node becomes unloaded and leaves PWDOInt's stack. True
    ''' means an unload finished: the pending slot is freed and the caption is re-sent, now from the
    ''' cache, possibly with the " -" marker. Both cases hand the synchronizer back for disposal, so
    ''' the next load creates a new one.
    ''' </summary>
    Friend Sub CallbackDtmWrapper_DtmDeleted(ByVal garbagecollectflag As Boolean)
        Dim tmpSync As clsSynchronizer
        If Me.IsDisposed Then Exit Sub
        If Not garbagecollectflag Then
            m_Loaded = False
            m_DtmWrapper = Nothing 'Security Problem with DtmWrapper (ByVal)
            PWDOInt.StackRemoveNode(Me)
        Else
            m_DtmWrapperGarbageCollect = Nothing 'Security Problem with DtmWrapper (ByVal) 
            CallbackDtmWrapper_OnCaption(CType(Me, PWID.IPACTwareProjectNode).Caption)
        End If

        ' Takes the synchronizer out with Interlocked.Exchange, so only one caller can hand it
        ' back even if Dispose runs at the same time.
        tmpSync = Threading.Interlocked.Exchange(Of clsSynchronizer)(m_Synchronizer, Nothing)
        If Not tmpSync Is Nothing Then
            PWDOInt.MarkSynchronizerAsDisposable(tmpSync)
        End If
    End Sub

    ''' <summary>
    ''' Sends the given caption to every IPACTwareProjectNodeEvents sink, using a cloned snapshot of
    ''' the list.
    ''' </summary>
    Friend Sub CallbackDtmWrapper_OnCaption(ByVal newcaption As String)
        Dim tmpObjectCol As PWUtil4.clsCollection

        If Me.IsDisposed Then Exit Sub
        If Not Me.IsDisposed Then
            SyncLock m_CallbackCol.SyncRoot
                tmpObjectCol = DirectCast(m_CallbackCol.Clone, PWUtil4.clsCollection)
            End SyncLock
            For Each tmpObject As PWID.IPACTwareProjectNodeEvents In tmpObjectCol
                tmpObject.OnCaption(Me, newcaption)
            Next
            tmpObjectCol = Nothing
        End If
    End Sub

    Friend Sub CallbackDtmWrapper_OnIcon(ByVal iconpath As String)
        Dim tmpPath As String
        Dim tmpIcon As System.Drawing.Icon = Nothing
        Dim tmpObjectCol As PWUtil4.clsCollection

        If Me.IsDisposed Then Exit Sub
        tmpPath = PWUtil4.clsStringUtil.NextString(iconpath, "file://", "", False)
        If tmpPath = "" Then
            tmpPath = iconpath
        End If

        tmpPath = tmpPath.Replace("/", "\")

        If tmpPath <> "" AndAlso PWUtil4.clsFile.FileExist(tmpPath) Then
            Try
                tmpIcon = New System.Drawing.Icon(tmpPath)
            Catch
            End Try

            If Not tmpIcon Is Nothing Then
                m_Icon = tmpIcon
                If Not Me.IsDisposed Then
                    SyncLock m_CallbackCol.SyncRoot
                        tmpObjectCol = DirectCast(m_CallbackCol.Clone, PWUtil4.clsCollection)
                    End SyncLock
                    For Each tmpObject As PWID.IPACTwareProjectNodeEvents In tmpObjectCol
                        tmpObject.OnIcon(Me, tmpIcon)
                    Next
                    tmpObjectCol = Nothing
                End If
            End If
        End If
    End Sub

#Region "SystemModule DtmInstanceThread"


    'Security problem Callable via UDT Interfaces can have no delegates as parameters
    'Thread call with no Exception within a dtm loadwill block the serverthread!!!!
    'Callback from the Stahelper to this method caused possible exceptions. In the case of an Exceptions
    'The instantiation might not complete. Adding an try catch around might fail.
    'The instantiation is thread sensitive. Therefore all modules should handle this process.
    ''' <summary>
    ''' InstantiateDtmWrapper as delegate Asynchloaded. No basetypes should be passt as parameters. Create encapsuling structure
    ''' OBJECTS only are used cause of SECURITY Aspects of PACTware
    ''' </summary>
    ''' <param name="connectflag"></param>
    ''' <param name="beforedeletepermanent"></param>
    ''' <remarks></remarks>
    Private Delegate Sub InstantiateDtmWrapperDelegate(ByVal connectflag As Boolean, ByVal beforedeletepermanent As Boolean)
#End Region

#Region "OBJECT CALLBACK INTERFACE"

    'Security problem A callback from a stahelper directly into UDT is forbidden.
    'Noparameters are allowed cause it could be a delegate via network
    Private Function DoCallback(ByVal indata As Object, ByRef outdata As Object) As Boolean Implements Interop.PWDOSTAHelper40._ISTAHelperCallback.DoCallback
        ' Entry point for the STA helper route in LoadDTMWrapper; indata carries connectstate, and
        ' beforedeletepermanent is always False here.
        DoCallback = False
        Try
            InstantiateDTMWrapper(CBool(indata), False)
            DoCallback = True
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function
#End Region


#Region "SystemModule DtmDeleteThread"
    ''' <summary>
    ''' Signature matching the wrapper's OnPreparedToRelease for GUI-thread posting.
    ''' </summary>
    Private Delegate Function AsyncCallbackOnPreparedToRelease() As Boolean
#End Region

    ''' <summary>
    ''' Forwards the diagnosis item list response to the live wrapper; it is dropped while unloaded.
    ''' </summary>
    Friend Sub CallbackIDtmSingleDeviceDataAccessEvents_OnItemListResponse(ByVal invokeId As String)
        If Me.IsDisposed Then
            Return
        End If
        Dim tmpDtmWrapper As clsFdtDtm = m_DtmWrapper
        If (Not tmpDtmWrapper Is Nothing) Then
            tmpDtmWrapper.DiagnosisFdt_OnItemListResponse(invokeId)
        End If
    End Sub

    ''' <summary>
    ''' Forwards the diagnosis read response to the live wrapper; it is dropped while unloaded.
    ''' </summary>
    Friend Sub CallbackIDtmSingleDeviceDataAccessEvents_OnReadResponse(ByVal invokeId As String)
        If Me.IsDisposed Then
            Return
        End If
        Dim tmpDtmWrapper As clsFdtDtm = m_DtmWrapper
        If (Not tmpDtmWrapper Is Nothing) Then
            tmpDtmWrapper.DiagnosisFdt_OnReadResponse(invokeId)
        End If
    End Sub

    ''' <summary>
    ''' Delegate signatures used to post the callbacks above to the GUI thread; each must match its
    ''' target method.
    ''' </summary>
    Private Delegate Sub AsyncCallback()
    Private Delegate Sub AsyncCallbackIDtmEvents_OnOnlineStateChangedDelegate(ByVal onlineState As Boolean)
    Private Delegate Sub AsyncCallbackIDtmEvents_OnParameterChangedDelegate(ByVal parameter As String)
    Private Delegate Sub AsyncCallbackIDtmEvents_OnProgressDelegate(ByVal title As String, ByVal percent As Short, ByVal Show As Boolean)
    Private Delegate Sub AsyncCallbackOnApplicationClosed()
    Private Delegate Sub AsyncCallbackReleaseCommunication(ByVal force As Boolean)

End Class
