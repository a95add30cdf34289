''' <summary>
''' Holds one catalogue entry's device-type metadata: names, vendor, protocols, documents, device
''' variants, dataset formats, classifications, identification data, icon and bitmap. The Friend
''' constructor fills it from collected values, and SetData rebuilds it from the string that GetData
''' produces, so the two must stay symmetric in key names and order. Collections are written as keys
''' with a 1-based index suffix and read back until the first missing index. SetPersistentData and
''' the Visible setter notify every registered event sink and set the Changed flag, which GetData
''' and SetData clear again. Two things are shared with other nodes: per-class-name behavior objects
''' in DtmBehaviorCol, and icons borrowed from other catalogue nodes that have the same icon path.
''' </summary>
Public Class clsCatalogueNode
	Inherits PWUtil4.clsPWBase
	Implements PWID.IPACTwareCatalogueNode, _
				PWID.IPACTwarePersistentData, _
                PWID.IPACTwareControlInformation, _
                PWID.IPACTwareCatalogueNodeInfo, _
                PWID.IPACTwareCatalogueNodeIdentInfo, _
                PWID.IPACTwareCatalogueNodeInfo1


    '**************************************************
    '*	Constants
    '**************************************************
    Private Const CAKTVERSION As String = "4"

    ''' <summary>
    ''' Value keys for GetData and SetData. List keys get a 1-based index appended, so the first
    ''' required protocol is stored under "RequiredProtocol1". Renaming a key makes earlier saved
    ''' records lose that value.
    ''' </summary>
    Private Const CCAT_UPLOADDOWNLOAD As String = "UploadDownload"
    Private Const CCAT_VERSION As String = "Version"
    Private Const CCAT_VISIBLE As String = "Visible"
    Private Const CCAT_VENDOR As String = "Vendor"
    Private Const CCAT_DESCRIPTION As String = "Description"
    Private Const CCAT_DEVICETYPEID As String = "DeviceTypeId"
    Private Const CCAT_GROUP As String = "Group"
    Private Const CCAT_ICON As String = "Icon"
    Private Const CCAT_ICONPATH As String = "IconPath"
    Private Const CCAT_BITMAP As String = "Bitmap"
    Private Const CCAT_NAME As String = "Name"
    Private Const CCAT_DTMFEATURE As String = "DtmFeature"
    Private Const CCAT_CLASSNAME As String = "Classname"
    Private Const CCAT_CATEGORY As String = "Category"
    Private Const CCAT_DATAID As String = "DataId"
    Private Const CCAT_DATA As String = "Data"
    Private Const CCAT_SUPPPROTOCOL As String = "SupportedProtocol"
    Private Const CCAT_SUPPPROTOCOLNAME As String = "SupportedProtocolName"
    Private Const CCAT_REQPROTOCOL As String = "RequiredProtocol"
    Private Const CCAT_REQPROTOCOLNAME As String = "RequiredProtocolName"
    Private Const CCAT_FDTVERSION As String = "FDTVersion"
    Private Const CCAT_FULLDTMINFORMATION As String = "FullDtmInformation"
    Private Const CCAT_DTMVERSION As String = "DTMVersion"
    Private Const CCAT_DTMVERSIONDATE As String = "DTMVersionDate"

    ''' <summary>
    ''' Per-document keys. Every field of document i carries the suffix i, and SetData treats the
    ''' label key as the marker that document i exists.
    ''' </summary>
    Private Const CCAT_DOCUMENT_CLASSIFICATION As String = "DocumentClassification"
    Private Const CCAT_DOCUMENT_EXE As String = "DocumentExe"
    Private Const CCAT_DOCUMENT_EXEPARAMETER As String = "DocumentExeParameter"
    Private Const CCAT_DOCUMENT_FILE As String = "DocumentFile"
    Private Const CCAT_DOCUMENT_HELP As String = "DocumentHelp"
    Private Const CCAT_DOCUMENT_LABEL As String = "DocumentLabel"
    Private Const CCAT_DOCUMENT_LANGUAGEID As String = "DocumentLanguageid"
    Private Const CCAT_DOCUMENT_URL As String = "DocumentUrl"

    ''' <summary>
    ''' Device variant keys. SetData treats the name key as the marker that variant i exists.
    ''' </summary>
    Private Const CCAT_DEVICEVARIANT_NAME As String = "DeviceVariantName"
    Private Const CCAT_DEVICEVARIANT_INFO As String = "DeviceVariantInfo"
    Private Const CCAT_DEVICEVARIANT_ORDERCODE As String = "DeviceVariantOrderCode"

    ''' <summary>
    ''' Without a suffix these keys hold the current dataset format. With an index suffix they hold
    ''' entry i of the dataset format list, so one set of names serves both.
    ''' </summary>
    Private Const CCAT_DATASETFORMAT_ID As String = "DatasetForamtId"
    Private Const CCAT_DATASETFORMAT_DESCRIPTION As String = "DatasetForamtDescription"
    Private Const CCAT_DATASETFORMAT_FULLYSUPPORTED As String = "DatasetForamtFullySupported"

    ''' <summary>
    ''' The classification key is indexed per entry, while the domain key is a single value.
    ''' </summary>
    Private Const CCAT_CLASSIFICATION_CLASSIFICATION As String = "ClassificationClassification"
    Private Const CCAT_CLASSIFICATIONDOMAIN As String = "ClassificationDomain"

    ''' <summary>
    ''' The protocol-id key is the presence marker for identification entry i, and its value also
    ''' becomes the collection key for that entry.
    ''' </summary>
    Private Const CCAT_IDENTIFICATIONINFORMATION_PROTID As String = "IdentificationInformationProtID"
    Private Const CCAT_IDENTIFICATIONINFORMATION As String = "IdentificationInformation"

    Private Const CCAT_PROT_CHANNEL As String = "ProtChannelName"
    Private Const CCAT_PROT_CHANNEL_PROTID As String = "ProtChannelNameProtId"

    '**************************************************
    '*	Class Variables
    '**************************************************
    Private m_LockObject As New Object
    ''' <summary>
    ''' Set by SetPersistentData and the Visible setter. Cleared only after a complete GetData or
    ''' SetData. Read through Changed.
    ''' </summary>
    Private m_Changed As Boolean
    ''' <summary>
    ''' Registered event sinks, keyed by their descriptor id. They are walked by position from 1 to
    ''' Count whenever a notification goes out.
    ''' </summary>
    Private m_CallbackCol As PWUtil4.clsCollection
    ''' <summary>
    ''' Persistent data sets keyed by descriptor id. SetPersistentData removes an existing key
    ''' before adding, so each id holds at most one entry.
    ''' </summary>
    Private m_PersDataCol As PWUtil4.clsCollection


    '--- Catalogue Info
    Private m_Description As String
    Private m_DeviceTypeid As String
    Private m_Group As String
    ''' <summary>
    ''' Icon that the Icon property hands out. It can be this node's own persistent icon or one
    ''' borrowed from another node, so Dispose does not dispose it.
    ''' </summary>
    Private m_Icon As System.Drawing.Icon = Nothing
    ''' <summary>
    ''' Icon this node owns. Only this one is serialized by GetData and disposed by Dispose.
    ''' </summary>
    Private m_PersistentIcon As System.Drawing.Icon = Nothing
    ''' <summary>
    ''' Other nodes use this path to decide whether this node's persistent icon can be shared with
    ''' them.
    ''' </summary>
    Private m_IconPath As String = ""
    Private m_Bitmap As System.Drawing.Bitmap
    ''' <summary>
    ''' Only stored through the Language property. GetData does not write it and SetData does not
    ''' restore it.
    ''' </summary>
    Private m_Language As Integer
    Private m_Name As String
    Private m_RequiredProtocols As PWID.IPACTwareProtocolCollection
    Private m_SupportedProtocols As PWID.IPACTwareProtocolCollection
    Private m_Documents As PWID.IPACTwareDocumentCollection
    Private m_DeviceVariants As PWID.IPACTwareDeviceVariantCollection
    Private m_DatasetFormats As PWID.IPACTwareDatasetFormatCollection
    Private m_CurrentDatasetFormat As PWID.IPACTwareDatasetFormat
    Private m_ClassificationDomain As String
    Private m_Classifications As PWID.IPACTwareClassificationCollection

    Private m_Vendor As String
    Private m_Visible As Boolean = True
    ''' <summary>
    ''' clsDeviceIdentification entries keyed by protocol id, which is what
    ''' GetIdentificationInformation looks up.
    ''' </summary>
    Private m_IdentInfoCol As PWUtil4.clsCollection
    Private m_Classname As String

    ''' <summary>
    ''' SetData restores this differently depending on the record version it finds.
    ''' </summary>
    Private m_FDTVersion As modFDTConstants.FDT_VERSION
    Private m_UploadDownloadFlag As Boolean
    Private m_FullDtmInformation As String

    'special dtm depetent behavior
    Private m_DtmBehavior As clsDtmBehavior = Nothing

    ' Catalogue Version Infos
    Private m_DtmVersion As String
    ''' <summary>
    ''' Kept and serialized as plain text, with no parsing or checking.
    ''' </summary>
    Private m_DtmVersionDate As String
    '**************************************************
    '*	Class Functions
    '**************************************************
    Public Sub New()
        ' All collections start empty, so a GetData call straight away writes no indexed keys. The
        ' behavior object stays Nothing until SetData runs, so PrivateNode needs SetData to have
        ' been called first.
        MyBase.New()
        m_CallbackCol = New PWUtil4.clsCollection
        m_PersDataCol = New PWUtil4.clsCollection
        m_SupportedProtocols = New PWUtil4.clsProtocolCollection
        m_RequiredProtocols = New PWUtil4.clsProtocolCollection
        m_Documents = New clsDocumentCollection
        m_DeviceVariants = New clsDeviceVariantCollection
        m_DatasetFormats = New clsDatasetFormatCollection
        m_Classifications = New clsClassificationCollection
        m_IdentInfoCol = New PWUtil4.clsCollection
    End Sub
    '-------------------------------------------------------
    Friend Sub New(ByVal classname As String, _
                    ByVal name As String, _
                    ByVal description As String, _
                    ByVal vendor As String, _
                    ByVal group As String, _
                    ByVal icon As System.Drawing.Icon, _
                    ByVal suppcol As PWID.IPACTwareProtocolCollection, _
                    ByVal reqcol As PWID.IPACTwareProtocolCollection, _
                    ByVal fdtversion As modFDTConstants.FDT_VERSION, _
                    ByVal uploaddownloadflag As Boolean, _
                    ByVal fulldtminformation As String, _
                    ByVal devicetypeid As String, _
                    ByVal doccol As PWID.IPACTwareDocumentCollection, _
                    ByVal devcol As PWID.IPACTwareDeviceVariantCollection, _
                    ByVal bitmap As System.Drawing.Bitmap, _
                    ByVal currentdatasetformat As PWID.IPACTwareDatasetFormat, _
                    ByVal datasetformatcol As PWID.IPACTwareDatasetFormatCollection, _
                    ByVal classificationcol As PWID.IPACTwareClassificationCollection, _
                    ByVal classificationdomain As String, _
                    ByVal id As String, _
                    ByVal identinfocol As PWUtil4.clsCollection, _
                    ByVal iconpath As String, _
                    ByVal dtmversion As String, _
                    ByVal dtmversiondate As String)
        ' The id argument goes to the base class, not to a field of this node.
        MyBase.New(id)

        ' Nodes with the same class name share one behavior object. The first node with a new
        ' class name creates it and registers it under that name, and later nodes reuse it. The
        ' lookup is expected to yield Nothing for a name it does not know.
        m_DtmBehavior = DtmBehaviorCol.Item(classname)
        If m_DtmBehavior Is Nothing Then
            m_DtmBehavior = New clsDtmBehavior(classname)
            DtmBehaviorCol.Add(m_DtmBehavior, classname)
        End If

        ' These two collections always start empty here. The other collections below are stored as
        ' the given references, so the caller and this node share them.
        m_CallbackCol = New PWUtil4.clsCollection
        m_PersDataCol = New PWUtil4.clsCollection
        m_Visible = True

        m_Classname = classname
        m_FDTVersion = fdtversion
        m_Name = name
        m_Description = description
        m_Vendor = vendor
        m_Group = group
        m_Icon = icon
        ' The same icon object serves as both the handed-out icon and the owned icon. Dispose
        ' frees it once, through m_PersistentIcon.
        m_PersistentIcon = icon
        m_IconPath = iconpath
        m_Bitmap = bitmap
        m_SupportedProtocols = suppcol
        m_RequiredProtocols = reqcol
        m_UploadDownloadFlag = uploaddownloadflag
        m_FullDtmInformation = fulldtminformation
        m_DeviceTypeid = devicetypeid
        m_Documents = doccol
        m_DeviceVariants = devcol

        m_CurrentDatasetFormat = currentdatasetformat
        m_DatasetFormats = datasetformatcol

        m_ClassificationDomain = classificationdomain
        m_Classifications = classificationcol
        m_IdentInfoCol = identinfocol

        m_DtmVersion = dtmversion
        m_DtmVersionDate = dtmversiondate
    End Sub
    '--------------------------------------------------------------------
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

        ' Images are disposed only on an explicit dispose. The references are cleared in both
        ' cases, and the method always returns True.
        If disposing Then
            Try
                If m_PersistentIcon IsNot Nothing Then m_PersistentIcon.Dispose()
                If m_Bitmap IsNot Nothing Then m_Bitmap.Dispose()
            Catch ex As Exception
                ' A failure while disposing an image is reported, and the clearing of fields below
                ' still runs.
                ShowExeption(ex)
            End Try
        End If

        m_SupportedProtocols = Nothing
        m_RequiredProtocols = Nothing
        m_Documents = Nothing
        m_DeviceVariants = Nothing
        m_PersDataCol = Nothing
        m_DatasetFormats = Nothing
        m_CurrentDatasetFormat = Nothing
        m_Classifications = Nothing
        m_Icon = Nothing
        m_PersistentIcon = Nothing
        m_Bitmap = Nothing
        m_DtmBehavior = Nothing

        Return True
    End Function

    Friend ReadOnly Property DtmBehavior() As clsDtmBehavior
        Get
            Return m_DtmBehavior
        End Get
    End Property

    Friend ReadOnly Property FullDTMInformation() As String
        Get
            Return m_FullDtmInformation
        End Get
    End Property

    Friend ReadOnly Property FDTVersion() As modFDTConstants.FDT_VERSION
        Get
            Return m_FDTVersion
        End Get
    End Property

    Friend ReadOnly Property Classname() As String
        Get
            Return Me.m_Classname
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as DeviceTypeid, only under a Friend name.
    ''' </summary>
    Friend ReadOnly Property DeviceTypeXml() As String
        Get
            Return Me.m_DeviceTypeid
        End Get
    End Property

    Friend ReadOnly Property UploadDownloadFlag() As Boolean
        Get
            Return Me.m_UploadDownloadFlag
        End Get
    End Property

    Friend ReadOnly Property IconPath() As String
        Get
            Return m_IconPath
        End Get
    End Property

    ''' <summary>
    ''' Unlike the Visible setter, this neither notifies sinks nor sets m_Changed, so Changed stays
    ''' as it was.
    ''' </summary>
    Friend Sub SetUploadDownloadFlag(ByVal newvalue As Boolean)
        Me.m_UploadDownloadFlag = newvalue
    End Sub

#Region "IPACTwareCatalogue                                                 "

    ''' <summary>
    ''' Only the About type maps to a control name. Every other type returns "", and typinfo is not
    ''' consulted.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
                                           ByVal typinfo As String) As String _
                                    Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId

        Dim res As String = ""

        Try
            TraceIn()

            Select Case typ

                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    res = "ctrlAbout"

            End Select

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function
    '--------------------------------------------------------------------
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) _
                                        As Boolean Implements PWID.IPACTwareCatalogueNode.AddEventSink

        ' The sink must also be a descriptor, because its id is the collection key. If that
        ' conversion fails, the outer handler reports the error and the result is False.
        Dim Res As Boolean = False
        Dim desc As PWID.IPACTwareDescriptor

        Try
            TraceIn()
            desc = sink
            Try
                ' Any exception from Add is swallowed, and the method still returns True.
                m_CallbackCol.Add(sink, desc.id)
            Catch ex As Exception

            End Try

            Res = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return Res
    End Function
    '--------------------------------------------------------------------
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) _
                                        As Boolean Implements PWID.IPACTwareCatalogueNode.RemoveEventSink

        ' Returns True only when Remove completes without an exception. A failed removal is
        ' silent.
        Dim Res As Boolean = False
        Dim desc As PWID.IPACTwareDescriptor

        Try
            TraceIn()
            desc = sink
            Try
                m_CallbackCol.Remove(desc.id)
                Res = True
            Catch ex As Exception

            End Try
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return Res
    End Function
    '--------------------------------------------------------------------
#End Region

#Region "IPACTwarePersistentData                                            "

    Public Function GetPersistentData(ByVal Descriptor As _
                                      PWID.IPACTwareDescriptor) _
                                        As String _
                                        Implements PWID.IPACTwareCatalogueNode.GetPersistentData
        ' Returns "" both when no entry exists for the descriptor and when the stored data is
        ' empty.
        Dim res As String = ""
        Dim data As clsDataSet = Nothing

        Try
            TraceIn()

            Try
                ' A lookup failure is swallowed, so data stays Nothing and the result is "".
                data = m_PersDataCol.Item(Descriptor.id)
            Catch ex As Exception

            End Try

            If Not (data Is Nothing) Then
                res = data.Data
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function
    '--------------------------------------------------------------------
    Public Function SetPersistentData(ByVal Descriptor As _
                                      PWID.IPACTwareDescriptor, _
                                      ByVal data As String) As _
                                      Boolean _
                                      Implements PWID.IPACTwareCatalogueNode.SetPersistentData
        ' Replaces any existing entry for the descriptor id, then notifies sinks.
        Dim res As Boolean = False

        Try
            TraceIn()
            Try
                ' Removing first makes the Add below act as an overwrite. When the key is absent,
                ' the exception is ignored.
                m_PersDataCol.Remove(Descriptor.id)
            Catch ex As Exception

            End Try

            Dim sink As PWID.IPACTwareCatalogueNodeEvents
            Dim ds As New clsDataSet(Descriptor.id, data)
            m_PersDataCol.Add(ds, Descriptor.id)

            ' Sinks get OnChange in registration order. If one throws, the remaining sinks are
            ' skipped and m_Changed is not set, although the data is already stored, and the
            ' result is False.
            For i As Long = 1 To m_CallbackCol.Count
                sink = m_CallbackCol.Item(i)
                sink.OnChange(Me)
            Next i
            m_Changed = True

            res = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function
#End Region

#Region "IPACTwareCatalogueNodeInfo                                         "

    Public ReadOnly Property Description() As String _
                Implements PWID.IPACTwareCatalogueNode.Description
        Get
            Return Me.m_Description
        End Get
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property DeviceObject() As PWID.IPACTwareDevice Implements PWID.IPACTwareCatalogueNode.DeviceObject
        Get
            ' Every node returns the same PWDO object, and ParentNode returns it too.
            Return PWDO
        End Get
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property DeviceTypeid() As String Implements PWID.IPACTwareCatalogueNode.DeviceTypeid
        Get
            Return m_DeviceTypeid
        End Get
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property Group() As String Implements PWID.IPACTwareCatalogueNode.Group
        Get
            ' An empty stored group yields "". Otherwise the stored value is resolved through
            ' GroupCol, passing it as both arguments.
            Dim g$ = ""
            If Me.m_Group <> "" Then g = GroupCol.Item(Me.m_Group, Me.m_Group)
            Return g
        End Get
    End Property

    '--------------------------------------------------------------------
    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareCatalogueNode.Icon
        Get
            ' Fills m_Icon lazily. It returns the cached icon, or searches the catalogue for a
            ' node with the same icon path that owns a persistent icon, caches that icon and
            ' returns it. If nothing matches, it returns Nothing without caching, so the next call
            ' searches again.
            SyncLock m_LockObject
                If Not m_Icon Is Nothing Then
                    Return m_Icon
                Else
                    ' After SetData only m_PersistentIcon is restored. The scan below also visits
                    ' this node when it is in the catalogue, which is how a node finds its own
                    ' restored icon.
                    If Not String.IsNullOrEmpty(m_IconPath) Then
                        'search for a bitmap 
                        For i As Integer = 1 To PWBO.Catalogue().Count
                            Dim d As PWID.IPACTwareDescriptor = PWBO.Catalogue().Item(i)
                            If TypeOf d Is clsCatalogueNode Then
                                'strange condition:
                                'people might change the iconpath to alter the icon on the fly
                                '--> then the path and the icon would not match
                                Dim node = TryCast(d, clsCatalogueNode)
                                If node IsNot Nothing Then
                                    ' A node only qualifies when its path matches this one and it
                                    ' actually owns an icon, so nodes that merely borrowed an icon
                                    ' cannot pass it on.
                                    If (node.IconPath = m_IconPath) AndAlso (Not node.m_PersistentIcon Is Nothing) Then
                                        m_Icon = node.m_PersistentIcon
                                        Return m_Icon
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End SyncLock

            Return Nothing
        End Get
    End Property
    '--------------------------------------------------------------------
    Public Property Language() As Integer Implements PWID.IPACTwareCatalogueNode.Language
        Get
            Return Me.m_Language
        End Get
        Set(ByVal value As Integer)
            Me.m_Language = value
        End Set
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property Name() As String Implements PWID.IPACTwareCatalogueNode.Name
        Get
            Return Me.m_Name
        End Get
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property RequiredProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNode.RequiredProtocols
        Get
            Return m_RequiredProtocols
        End Get
    End Property

    '--------------------------------------------------------------------
    Public ReadOnly Property SupportedProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNode.SupportedProtocols
        Get
            Return m_SupportedProtocols
        End Get
    End Property

    '--------------------------------------------------------------------
    Public ReadOnly Property Vendor() As String Implements PWID.IPACTwareCatalogueNode.Vendor
        Get
            Return Me.m_Vendor
        End Get
    End Property

    '--------------------------------------------------------------------
    Public Property Visible() As Boolean Implements PWID.IPACTwareCatalogueNode.Visible
        Get
            ' The getter gives the stored flag. It defaults to True both in construction and in
            ' SetData.
            Return Me.m_Visible
        End Get
        Set(ByVal Value As Boolean)
            Dim sink As PWID.IPACTwareCatalogueNodeEvents
            Try
                TraceIn()

                ' The value is stored before notification. Each sink then gets OnChange followed
                ' by OnVisible, and m_Changed is set even when the value did not change.
                Me.m_Visible = Value

                For i As Long = 1 To m_CallbackCol.Count
                    sink = m_CallbackCol.Item(i)
                    sink.OnChange(Me)
                    ' If a sink throws, later sinks get no notification and m_Changed stays unset.
                    ' The new visibility remains in place.
                    sink.OnVisible(Me, Value)
                Next i


                m_Changed = True
                TraceOut()
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property
    '--------------------------------------------------------------------
    Public ReadOnly Property PrivateNode() As Boolean Implements PWID.IPACTwareCatalogueNode.PrivateNode
        Get
            ' Reads the shared per-class-name behavior object, so it needs the Friend constructor
            ' or SetData to have set m_DtmBehavior.
            Return Me.m_DtmBehavior.PrivatNode
        End Get
    End Property
    '--------------------------------------------------------------------
    Public Function UseCaseSupported(ByVal usecase As PWID.PACTwareEnumDeviceUseCase) As Boolean Implements PWID.IPACTwareCatalogueNode.UseCaseSupported
        ' Download and upload both report the single upload/download flag. Frame communication,
        ' generic and upload-after-scan come from the shared behavior object. Any other use case
        ' is reported as supported. If the behavior object is missing, the resulting exception is
        ' reported and False is returned.
        Dim res As Boolean = False

        Try
            TraceIn()
            Select Case usecase
                Case PWID.PACTwareEnumDeviceUseCase.ID_DOWNLOAD   ''PWWrite
                    res = Me.m_UploadDownloadFlag
                Case PWID.PACTwareEnumDeviceUseCase.ID_UPLOAD   ''PWView
                    res = Me.m_UploadDownloadFlag
                Case PWID.PACTwareEnumDeviceUseCase.ID_FRAMECOMMUNICTION  '' PWFrame_Communication
                    res = Me.m_DtmBehavior.FrameCommunication
                Case PWID.PACTwareEnumDeviceUseCase.ID_IS_GENERIC  '' PWDeviceUsecaseStartWizard
                    res = Me.m_DtmBehavior.IsGeneric
                Case PWID.PACTwareEnumDeviceUseCase.ID_SCAN_UPLOAD  '' PWDeviceUseCaseUploadAfterScanAdd
                    res = Me.m_DtmBehavior.UploadAfterTopologyScanAdd
                Case Else
                    res = True
            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    '--------------------------------------------------------------------
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            ' True after SetPersistentData or a Visible change, until the next successful GetData
            ' or SetData.
            Return m_Changed
        End Get
    End Property

#End Region

#Region "ControlInformation                                                 "

    ''' <summary>
    ''' Writes every field through PWDataWriter into a memory stream and returns the bytes as UTF-8
    ''' text, which SetData reads back. On error the result is "" and m_Changed is left unchanged.
    ''' </summary>
    Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData
        Dim res As String = ""

        Try
            TraceIn()
            Using ms As New IO.MemoryStream
                ' The record version goes into the header and again as the "Version" value.
                ' SetData reads only the value, treating a record without it as version "1".
                Using sw As New PWUtil4.Resources.PWDataWriter(ms, "CATALOGUENODE", CAKTVERSION)


                    sw.AddData(CCAT_VERSION, CAKTVERSION)
                    sw.AddData(CCAT_VISIBLE, Me.m_Visible)
                    sw.AddData(CCAT_VENDOR, Me.m_Vendor)
                    sw.AddData(CCAT_DESCRIPTION, Me.m_Description)
                    sw.AddData(CCAT_DEVICETYPEID, Me.m_DeviceTypeid)
                    sw.AddData(CCAT_GROUP, Me.m_Group)

                    ' The owned icon is written even when it is Nothing, and the path is always
                    ' written. A borrowed m_Icon is never persisted. The bitmap key is written
                    ' only when a bitmap exists.
                    sw.AddData(CCAT_ICON, m_PersistentIcon)
                    sw.AddData(CCAT_ICONPATH, m_IconPath)
                    If Not (m_Bitmap Is Nothing) Then
                        sw.AddData(CCAT_BITMAP, m_Bitmap)
                    End If
                    sw.AddData(CCAT_NAME, m_Name)
                    sw.AddData(CCAT_UPLOADDOWNLOAD, Me.m_UploadDownloadFlag)

                    Dim i As Integer

                    ' Str gives positive numbers a leading space and Trim removes it, so i = 2
                    ' gives "RequiredProtocol2". An empty collection writes no keys, and SetData
                    ' then ends up with an empty collection.
                    For i = 1 To m_RequiredProtocols.Count
                        Dim prot As PWID.IPACTwareProtocol = m_RequiredProtocols.Item(i)
                        sw.AddData(CCAT_REQPROTOCOL & Trim(Str(i)), prot.Id)
                        sw.AddData(CCAT_REQPROTOCOLNAME & Trim(Str(i)), prot.Name)
                    Next i
                    For i = 1 To m_SupportedProtocols.Count
                        Dim prot As PWID.IPACTwareProtocol = m_SupportedProtocols.Item(i)
                        sw.AddData(CCAT_SUPPPROTOCOL & Trim(Str(i)), prot.Id)
                        sw.AddData(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), prot.Name)
                    Next i

                    ' The label key is the one SetData checks first, so every written document
                    ' needs a label for it to be found again.
                    For i = 1 To m_Documents.Count
                        Dim d As PWID.IPACTwareDocument = m_Documents.Item(i)
                        sw.AddData(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), d.Classification)
                        sw.AddData(CCAT_DOCUMENT_EXE & Trim(Str(i)), d.Exe)
                        sw.AddData(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), d.ExeParameter)
                        sw.AddData(CCAT_DOCUMENT_FILE & Trim(Str(i)), d.File)
                        sw.AddData(CCAT_DOCUMENT_HELP & Trim(Str(i)), d.Help)
                        sw.AddData(CCAT_DOCUMENT_LABEL & Trim(Str(i)), d.Label)
                        sw.AddData(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), d.LanguageId)
                        sw.AddData(CCAT_DOCUMENT_URL & Trim(Str(i)), d.Url)
                    Next i

                    ' On read, each variant is found through its name key, and the info and order
                    ' code default to "".
                    For i = 1 To m_DeviceVariants.Count
                        Dim dv As PWID.IPACTwareDeviceVariant = m_DeviceVariants.Item(i)
                        sw.AddData(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), dv.Info)
                        sw.AddData(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), dv.Name)
                        sw.AddData(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), dv.OrderCode)
                    Next i

                    ' The current format is optional and is written under unsuffixed keys. Its
                    ' absence makes SetData leave CurrentDatasetFormat as Nothing.
                    If Not (m_CurrentDatasetFormat Is Nothing) Then
                        sw.AddData(CCAT_DATASETFORMAT_ID, m_CurrentDatasetFormat.Id)
                        sw.AddData(CCAT_DATASETFORMAT_DESCRIPTION, m_CurrentDatasetFormat.Description)
                        sw.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED, m_CurrentDatasetFormat.FullySupported)
                    End If
                    For i = 1 To m_DatasetFormats.Count
                        Dim df As PWID.IPACTwareDatasetFormat = m_DatasetFormats.Item(i)
                        sw.AddData(CCAT_DATASETFORMAT_ID & Trim(Str(i)), df.Id)
                        sw.AddData(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), df.Description)
                        sw.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), df.FullySupported)
                    Next i

                    ' The list is indexed, while the domain is written once after it whether it is
                    ' empty or not.
                    For i = 1 To m_Classifications.Count
                        Dim c As PWID.IPACTwareClassification = m_Classifications.Item(i)
                        sw.AddData(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), c.Classification)
                    Next i
                    sw.AddData(CCAT_CLASSIFICATIONDOMAIN, m_ClassificationDomain)

                    For i = 1 To m_IdentInfoCol.Count
                        ' Entries are cast to clsDeviceIdentification, so this collection must
                        ' only ever hold that type.
                        Dim di As clsDeviceIdentification = m_IdentInfoCol.Item(i)
                        sw.AddData(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), di.Protid)
                        sw.AddData(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), di.Data)
                    Next i

                    sw.AddData(CCAT_CLASSNAME, m_Classname)
                    ' The enum is written as a value, which SetData reads as an integer for every
                    ' record version other than "1".
                    sw.AddData(CCAT_FDTVERSION, m_FDTVersion)
                    sw.AddData(CCAT_FULLDTMINFORMATION, m_FullDtmInformation)
                    sw.AddData(CCAT_DTMVERSION, m_DtmVersion)
                    sw.AddData(CCAT_DTMVERSIONDATE, m_DtmVersionDate)

                    ' Persistent data sets come last. The key and the data of entry i share the
                    ' same suffix.
                    For i = 1 To m_PersDataCol.Count
                        Dim d As clsDataSet = m_PersDataCol.Item(i)
                        sw.AddData(CCAT_DATAID & Trim(Str(i)), d.Key)
                        sw.AddData(CCAT_DATA & Trim(Str(i)), d.Data)
                    Next i
                    ' The writer is closed before the stream is read. m_Changed is cleared only
                    ' once every value has been written.
                    sw.Close()
                    m_Changed = False
                End Using
                ' UTF-8 here matches the UTF-8 decoding of the input at the start of SetData.
                res = System.Text.Encoding.UTF8.GetString(ms.ToArray())
            End Using

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Restores every field from a GetData string, using a default for each missing key. Each
    ''' collection is replaced by a new instance, so collection references handed out earlier keep
    ''' their old contents. If an error occurs partway, the fields read before it stay replaced and
    ''' m_Changed keeps its earlier value.
    ''' </summary>
    Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData

        Try
            TraceIn()

            TraceOut()
            Using ms As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(data))
                Using sr As New PWUtil4.Resources.PWDataReader(ms, True)

                    Dim vers As String = ""
                    Dim protocolid As String = ""
                    Dim cat As Integer
                    Dim key As String = ""
                    Dim itemdata As String = ""
                    Dim langid As Long = 0
                    Dim exeparam As String = vbNullString

                    Dim label, exe, file, help, url As String
                    Dim docclass As PWID.PACTwareEnumDocumentClassification

                    Dim classification As String

                    Dim devicevariantordercode As String = ""

                    Dim datasetformatid As String = ""
                    Dim datasetformatdescription As String = ""
                    Dim datasetformatfullysupported As Boolean = Nothing

                    'local vars for catalogue data 
                    Dim cat_fdtversion As String = ""


                    With sr
                        .GetValue(CCAT_VERSION, vers, "1")
                        .GetValue(CCAT_VISIBLE, m_Visible, True)
                        ' A record without a vendor gets "<UNKNOWN>" rather than "".
                        .GetValue(CCAT_VENDOR, m_Vendor, "<UNKNOWN>")
                        .GetValue(CCAT_DESCRIPTION, m_Description, "")
                        .GetValue(CCAT_DEVICETYPEID, m_DeviceTypeid, "")
                        .GetValue(CCAT_GROUP, m_Group, "")

                        ' Only the owned icon is restored here. m_Icon keeps whatever it already
                        ' held, and the Icon getter can pick up the restored icon through the
                        ' catalogue scan.
                        .GetValue(CCAT_ICON, m_PersistentIcon, Nothing)
                        .GetValue(CCAT_ICONPATH, m_IconPath, "")
                        .GetValue(CCAT_BITMAP, m_Bitmap, Nothing)

                        .GetValue(CCAT_NAME, m_Name, "")
                        ' Older records without the flag count as allowing upload and download.
                        .GetValue(CCAT_UPLOADDOWNLOAD, m_UploadDownloadFlag, True)

                        Dim i As Integer = 1
                        Dim col As PWUtil4.clsProtocolCollection = New PWUtil4.clsProtocolCollection
                        ' Reads indexed entries until the first missing id. For example, with
                        ' SupportedProtocol1 and SupportedProtocol2 present and SupportedProtocol3
                        ' missing, the result is two protocols, and anything after a gap is
                        ' ignored.
                        Do While (1 = 1)
                            Dim prot As PWUtil4.clsProtocol
                            Dim id$
                            Dim n$

                            .GetValue(CCAT_SUPPPROTOCOL & Trim(Str(i)), id, Nothing)
                            If id Is Nothing Then Exit Do
                            .GetValue(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), n, "")

                            prot = New PWUtil4.clsProtocol(id, n)
                            col.Add(prot)
                            i = i + 1
                        Loop
                        m_SupportedProtocols = col

                        i = 1
                        col = New PWUtil4.clsProtocolCollection
                        Do
                            Dim prot As PWUtil4.clsProtocol
                            Dim id$
                            Dim n$

                            .GetValue(CCAT_REQPROTOCOL & Trim(Str(i)), id, Nothing)
                            If id Is Nothing Then Exit Do
                            .GetValue(CCAT_REQPROTOCOLNAME & Trim(Str(i)), n, "")

                            prot = New PWUtil4.clsProtocol(id, n)
                            col.Add(prot)

                            i = i + 1
                        Loop
                        m_RequiredProtocols = col

                        i = 1
                        Dim doccol As clsDocumentCollection = New clsDocumentCollection
                        Do
                            Dim doc As clsDocument

                            ' The label is the presence marker for a document. The other document
                            ' fields default to "" or 0, and the classification defaults to 3
                            ' before it is converted to the enum.
                            .GetValue(CCAT_DOCUMENT_LABEL & Trim(Str(i)), label, Nothing)
                            If label Is Nothing Then Exit Do
                            .GetValue(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), cat, 3, True)
                            docclass = cat
                            .GetValue(CCAT_DOCUMENT_EXE & Trim(Str(i)), exe, "")
                            .GetValue(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), exeparam, "")
                            .GetValue(CCAT_DOCUMENT_FILE & Trim(Str(i)), file, "")
                            .GetValue(CCAT_DOCUMENT_HELP & Trim(Str(i)), help, "")
                            .GetValue(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), langid, 0L)
                            .GetValue(CCAT_DOCUMENT_URL & Trim(Str(i)), url, "")

                            ' The field variables are declared outside the loop, but each GetValue
                            ' call overwrites them with the read value or the default, so nothing
                            ' carries over from the previous document.
                            doc = New clsDocument(docclass, exe, exeparam, file, help, label, langid, url)
                            doccol.Add(doc)

                            i = i + 1
                        Loop
                        m_Documents = doccol

                        i = 1
                        Dim dvc As clsDeviceVariantCollection = New clsDeviceVariantCollection
                        Do
                            Dim dv As clsDeviceVariant
                            Dim name$
                            Dim info$

                            .GetValue(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), name, Nothing)
                            If name Is Nothing Then Exit Do
                            .GetValue(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), info, "")
                            .GetValue(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), devicevariantordercode, "")

                            dv = New clsDeviceVariant(name, info, devicevariantordercode)
                            dvc.Add(dv)

                            i = i + 1
                        Loop
                        m_DeviceVariants = dvc

                        ' The current format is cleared first and rebuilt only when its unsuffixed
                        ' id exists. That variable is then reused as the loop marker below.
                        m_CurrentDatasetFormat = Nothing
                        .GetValue(CCAT_DATASETFORMAT_ID, datasetformatid, Nothing)
                        If datasetformatid IsNot Nothing Then
                            .GetValue(CCAT_DATASETFORMAT_DESCRIPTION, datasetformatdescription, "")
                            .GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED, datasetformatfullysupported, False)
                            m_CurrentDatasetFormat = New clsDatasetFormat(datasetformatfullysupported, datasetformatid, datasetformatdescription)
                        End If

                        i = 1
                        Dim dfc As clsDatasetFormatCollection = New clsDatasetFormatCollection

                        Do
                            Dim df As clsDatasetFormat
                            ' This is the same base key as above, now with an index suffix. The
                            ' unsuffixed current-format entry is never mistaken for list entry 1.
                            .GetValue(CCAT_DATASETFORMAT_ID & Trim(Str(i)), datasetformatid, Nothing)
                            If datasetformatid Is Nothing Then Exit Do
                            .GetValue(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), datasetformatdescription, "")
                            .GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), datasetformatfullysupported, False)

                            df = New clsDatasetFormat(datasetformatfullysupported, datasetformatid, datasetformatdescription)
                            dfc.Add(df)

                            i = i + 1
                        Loop
                        m_DatasetFormats = dfc

                        i = 1
                        Dim cc As clsClassificationCollection = New clsClassificationCollection
                        Do
                            Dim cl As clsClassification
                            .GetValue(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), classification, Nothing)
                            If classification Is Nothing Then Exit Do

                            cl = New clsClassification(classification)
                            cc.Add(cl)

                            i = i + 1
                        Loop
                        m_Classifications = cc

                        .GetValue(CCAT_CLASSIFICATIONDOMAIN, m_ClassificationDomain, "")


                        i = 1
                        ' The protocol id read from each entry becomes that entry's key, which
                        ' GetIdentificationInformation relies on.
                        m_IdentInfoCol = New PWUtil4.clsCollection
                        Do
                            Dim di As clsDeviceIdentification
                            .GetValue(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), protocolid, Nothing)
                            If protocolid Is Nothing Then Exit Do

                            .GetValue(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), itemdata, "")

                            di = New clsDeviceIdentification(protocolid, itemdata)
                            m_IdentInfoCol.Add(di, protocolid)

                            i = i + 1
                        Loop

                        '-------------------SPECIAL HANDLING--------------------------
                        'reassign classname
                        .GetValue(CCAT_CLASSNAME, Me.m_Classname, "")

                        ' The class name is read before this lookup, so the behavior object
                        ' matches the restored class, just as in the Friend constructor.
                        m_DtmBehavior = (DtmBehaviorCol.Item(Me.Classname))
                        If m_DtmBehavior Is Nothing Then
                            m_DtmBehavior = New clsDtmBehavior(Me.Classname)
                            DtmBehaviorCol.Add(m_DtmBehavior, Me.Classname)
                        End If

                        ' Records of version "1" keep the FDT version as text. Val reads its
                        ' leading number: "1.2" or a missing key (default "1.2") gives the
                        ' addendum, while "1.1" gives FDT_1_2_0.
                        If vers = "1" Then
                            'reassign spec version
                            'if 1.2 --> 1.2_addendum
                            m_FDTVersion = FDT_VERSION.FDT_1_2_0
                            .GetValue(CCAT_FDTVERSION, cat_fdtversion, "1.2")
                            If Val(cat_fdtversion) >= 1.2 Then
                                m_FDTVersion = FDT_VERSION.FDT_1_2_0_ADDENDUM
                            End If
                        Else
                            ' Other record versions hold the enum as an integer. A missing key
                            ' gives 0, which is cast to the enum.
                            .GetValue(CCAT_FDTVERSION, cat, 0, True)
                            m_FDTVersion = cat
                        End If
                        .GetValue(CCAT_FULLDTMINFORMATION, m_FullDtmInformation, "")
                        .GetValue(CCAT_DTMVERSION, m_DtmVersion, "")
                        .GetValue(CCAT_DTMVERSIONDATE, m_DtmVersionDate, "")
                        '--------------------------------------------------

                        i = 1
                        ' Persistent data sets are rebuilt from scratch and keyed by their stored
                        ' id, which matches the lookups in GetPersistentData.
                        m_PersDataCol = New PWUtil4.clsCollection
                        Do
                            Dim d As clsDataSet
                            .GetValue(CCAT_DATAID & Trim(Str(i)), key, Nothing)
                            If key Is Nothing Then Exit Do
                            .GetValue(CCAT_DATA & Trim(Str(i)), itemdata, "")

                            d = New clsDataSet(key, itemdata)
                            m_PersDataCol.Add(d, key)

                            i = i + 1
                        Loop

                        ' Reached only after every value has been read. The freshly loaded node
                        ' then counts as unchanged.
                        m_Changed = False
                    End With

                End Using
            End Using
        Catch ex As Exception
            ShowExeption(ex)
        End Try

    End Sub


    ''' <summary>
    ''' dummy
    ''' </summary>
    Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        ' No locking takes place, and the method always returns True.
        Dim res As Boolean = False

        Try
            TraceIn()
            res = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function


    Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor _
                            Implements PWID.IPACTwarePersistentData.ParentNode
        Get
            Return PWDO
        End Get
    End Property

    ''' <summary>
    ''' dummy
    ''' </summary>
    Public Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData

    End Function

#End Region

#Region "IPACTwareInformation                                               "

    ''' <summary>
    ''' Access the name of the instance
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            ' Returns the class name, not the display name held in m_Name.
            Return Classname
        End Get
    End Property

#End Region

#Region "IPACTwareCatalogueNodeIdentInfo"

    ''' <summary>
    ''' Unknown protocol ids yield "" when the lookup returns Nothing. Any exception from the lookup
    ''' is reported through ShowExeption and also yields "".
    ''' </summary>
    Public Function GetIdentificationInformation(ByVal protocollid As String) As String Implements PWID.IPACTwareCatalogueNodeIdentInfo.GetIdentificationInformation
        Dim res As String = ""
        Dim di As clsDeviceIdentification

        Try
            TraceIn()

            di = m_IdentInfoCol.Item(protocollid)
            If Not (di Is Nothing) Then
                res = di.Data
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return res
    End Function

#End Region


#Region "IPACTwareCatalogueNodeInfo1"

    Public ReadOnly Property ClassificationDomain() As String Implements PWID.IPACTwareCatalogueNodeInfo1.ClassificationDomain
        Get
            Return Me.m_ClassificationDomain
        End Get
    End Property

    Public ReadOnly Property Classifications() As PWID.IPACTwareClassificationCollection Implements PWID.IPACTwareCatalogueNodeInfo1.Classifications
        Get
            Return Me.m_Classifications
        End Get
    End Property

    Public ReadOnly Property CurrentDatasetFormat() As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwareCatalogueNodeInfo1.CurrentDatasetFormat
        Get
            Return Me.m_CurrentDatasetFormat
        End Get
    End Property

    Public ReadOnly Property DataSetFormats() As PWID.IPACTwareDatasetFormatCollection Implements PWID.IPACTwareCatalogueNodeInfo1.DataSetFormats
        Get
            Return Me.m_DatasetFormats
        End Get
    End Property

    Public ReadOnly Property DeviceBitmap() As System.Drawing.Bitmap Implements PWID.IPACTwareCatalogueNodeInfo1.DeviceBitmap
        Get
            Return Me.m_Bitmap
        End Get
    End Property

    Public ReadOnly Property DeviceVariants() As PWID.IPACTwareDeviceVariantCollection Implements PWID.IPACTwareCatalogueNodeInfo1.DeviceVariants
        Get
            Return Me.m_DeviceVariants
        End Get
    End Property

    Public ReadOnly Property Documents() As PWID.IPACTwareDocumentCollection Implements PWID.IPACTwareCatalogueNodeInfo1.Documents
        Get
            Return Me.m_Documents
        End Get
    End Property

    ''' <summary>
    ''' Returns the same class name as the Friend Classname property.
    ''' </summary>
    Public ReadOnly Property ProgId() As String Implements PWID.IPACTwareCatalogueNodeInfo1.ProgId
        Get
            Return Me.m_Classname
        End Get
    End Property

    ''' <summary>
    ''' The three known versions map to fixed text. Any other value falls back to Enum.ToString,
    ''' which gives the member name, or the number if no member matches.
    ''' </summary>
    Public ReadOnly Property SpecVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo1.SpecVersion
        Get
            Dim res As String = ""

            Select Case Me.m_FDTVersion
                Case FDT_VERSION.FDT_1_2_0
                    res = "1.2.0"

                Case FDT_VERSION.FDT_1_2_0_ADDENDUM

                    res = "1.2.0 Addendum"


                Case FDT_VERSION.FDT_1_2_1
                    res = "1.2.1"
                Case Else
                    res = Me.m_FDTVersion.ToString
            End Select

            Return res
        End Get
    End Property

    ''' <summary>
    ''' Both version properties return the stored text unchanged. SetData defaults them to "".
    ''' </summary>
    Public ReadOnly Property DTMVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo1.DTMVersion
        Get
            Return m_DtmVersion
        End Get
    End Property

    Public ReadOnly Property DTMVersionDate() As String Implements PWID.IPACTwareCatalogueNodeInfo1.DTMVersionDate
        Get
            Return m_DtmVersionDate
        End Get
    End Property

#End Region
End Class
