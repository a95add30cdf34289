' Holds one catalogue entry (name, vendor, protocols, documents, variants, dataset formats,
' classifications, identification data, icon and bitmap) and exposes it read-only through the
' catalogue interfaces. Values come either from the Friend constructor or from SetData, which
' parses a text block made by GetData. Both methods use the same CCAT_ keys, so they must be
' changed together. Registered event sinks live in m_CallbackCol and are told about changes by
' SetPersistentData and the Visible setter, which also set m_Changed. A GetData or SetData that
' runs to its end clears that flag.
#Region "Imports"

Imports PWID
Imports PWUtil4
Imports PWCategoryInfo

#End Region

Public Class clsCatalogueNode

	Inherits clsPWBase

	Implements IPACTwareCatalogueNode
	Implements IPACTwarePersistentData
	Implements IPACTwareControlInformation
	Implements IPACTwareCatalogueNodeInfo
	Implements IPACTwareCatalogueNodeIdentInfo
	Implements IPACTwareCatalogueNodeInfo1
	'alle Callbaks an die eventSink Objekte
	Private m_LockObject As New Object
	''' <summary>
	''' Set to True by SetPersistentData and the Visible setter. It is cleared only by a GetData or
	''' SetData that completes, and it is what Changed reports.
	''' </summary>
	Private m_Changed As Boolean
	''' <summary>
	''' Event sinks keyed by their descriptor id and read by index starting at 1 when notifying.
	''' AddEventSink and RemoveEventSink are the only methods that change it.
	''' </summary>
	Private m_CallbackCol As New clsCollection
	''' <summary>
	''' clsDataSet entries keyed by descriptor id. SetPersistentData replaces them one entry at a
	''' time, SetData replaces the whole collection, and GetData writes them last as numbered
	''' DataId/Data pairs.
	''' </summary>
	Private m_PersDataCol As New clsCollection
	Private m_Description As String
	Private m_DeviceTypeid As String
	Private m_Group As String
	''' <summary>
	''' What Icon returns. After construction or SetData it is the same object as m_PersistentIcon,
	''' so Dispose only disposes that field.
	''' </summary>
	Private m_Icon As System.Drawing.Icon = Nothing
	''' <summary>
	''' The icon that is saved and disposed; SetData also gives m_Icon this object.
	''' </summary>
	Private m_PersistentIcon As System.Drawing.Icon = Nothing
	Private m_IconPath As String = ""
	Private m_Bitmap As System.Drawing.Bitmap
	''' <summary>
	''' Read and written only through Language; GetData does not save it.
	''' </summary>
	Private m_Language As Integer
	Private m_Name As String
	Private m_RequiredProtocols As IPACTwareProtocolCollection
	Private m_SupportedProtocols As IPACTwareProtocolCollection
	Private m_Documents As IPACTwareDocumentCollection
	Private m_DeviceVariants As IPACTwareDeviceVariantCollection
	Private m_DatasetFormats As IPACTwareDatasetFormatCollection
	Private m_CurrentDatasetFormat As IPACTwareDatasetFormat
	Private m_ClassificationDomain As String
	Private m_Classifications As IPACTwareClassificationCollection
	Private m_Vendor As String
	Private m_Visible As Boolean = True
	''' <summary>
	''' Left Nothing by the parameterless constructor, which is why GetData guards its count.
	''' SetData fills it with clsDeviceIdentification items keyed by protocol id.
	''' </summary>
	Private m_IdentInfoCol As clsCollection
	Private m_Classname As String
	''' <summary>
	''' Saved as its integer value. SetData rebuilds it from that integer, or from a version string
	''' when the data is format version 1.
	''' </summary>
	Private m_FDTVersion As FDT_VERSION
	Private m_UploadDownloadFlag As Boolean
	Private m_FullDtmInformation As String
	Private m_DtmVersion As String
	Private m_DtmVersionDate As String
	''' <summary>
	''' Format version written both into the writer header and under the Version key. SetData only
	''' treats "1" differently, and only in how it reads FDTVersion.
	''' </summary>
	Const CAKTVERSION As String = "4"
	'persistenter Daten
	Const CCAT_UPLOADDOWNLOAD As String = "UploadDownload"
	Const CCAT_VERSION As String = "Version"
	Const CCAT_VISIBLE As String = "Visible"
	Const CCAT_VENDOR As String = "Vendor"
	Const CCAT_DESCRIPTION As String = "Description"
	Const CCAT_DEVICETYPEID As String = "DeviceTypeId"
	Const CCAT_GROUP As String = "Group"
	Const CCAT_ICON As String = "Icon"
	Const CCAT_ICONPATH As String = "IconPath"
	Const CCAT_BITMAP As String = "Bitmap"
	Const CCAT_NAME As String = "Name"
	Const CCAT_DTMFEATURE As String = "DtmFeature"
	Const CCAT_CLASSNAME As String = "Classname"
	Const CCAT_CATEGORY As String = "Category"
	Const CCAT_DATAID As String = "DataId"
	Const CCAT_DATA As String = "Data"
	Const CCAT_SUPPPROTOCOL As String = "SupportedProtocol"
	Const CCAT_SUPPPROTOCOLNAME As String = "SupportedProtocolName"
	Const CCAT_REQPROTOCOL As String = "RequiredProtocol"
	Const CCAT_REQPROTOCOLNAME As String = "RequiredProtocolName"
	Const CCAT_FDTVERSION As String = "FDTVersion"
	Const CCAT_FULLDTMINFORMATION As String = "FullDtmInformation"
	Const CCAT_DTMVERSION As String = "DTMVersion"
	Const CCAT_DTMVERSIONDATE As String = "DTMVersionDate"
	Const CCAT_DOCUMENT_CLASSIFICATION As String = "DocumentClassification"
	Const CCAT_DOCUMENT_EXE As String = "DocumentExe"
	Const CCAT_DOCUMENT_EXEPARAMETER As String = "DocumentExeParameter"
	Const CCAT_DOCUMENT_FILE As String = "DocumentFile"
	Const CCAT_DOCUMENT_HELP As String = "DocumentHelp"
	Const CCAT_DOCUMENT_LABEL As String = "DocumentLabel"
	Const CCAT_DOCUMENT_LANGUAGEID As String = "DocumentLanguageid"
	Const CCAT_DOCUMENT_URL As String = "DocumentUrl"
	Const CCAT_DEVICEVARIANT_NAME As String = "DeviceVariantName"
	Const CCAT_DEVICEVARIANT_INFO As String = "DeviceVariantInfo"
	Const CCAT_DEVICEVARIANT_ORDERCODE As String = "DeviceVariantOrderCode"
	Const CCAT_DATASETFORMAT_ID As String = "DatasetForamtId"
	Const CCAT_DATASETFORMAT_DESCRIPTION As String = "DatasetForamtDescription"
	Const CCAT_DATASETFORMAT_FULLYSUPPORTED As String = "DatasetForamtFullySupported"
	Const CCAT_CLASSIFICATION_CLASSIFICATION As String = "ClassificationClassification"
	Const CCAT_CLASSIFICATIONDOMAIN As String = "ClassificationDomain"
	Const CCAT_IDENTIFICATIONINFORMATION_PROTID As String = "IdentificationInformationProtID"
	Const CCAT_IDENTIFICATIONINFORMATION As String = "IdentificationInformation"
	Const CCAT_PROT_CHANNEL As String = "ProtChannelName"
	Const CCAT_PROT_CHANNEL_PROTID As String = "ProtChannelNameProtId"

	''' <summary>
	''' Starts with empty collections so the Count loops in GetData work even before SetData is
	''' called. m_IdentInfoCol stays Nothing.
	''' </summary>
	Public Sub New()

		Me.m_SupportedProtocols = New clsProtocolCollection
		Me.m_RequiredProtocols = New clsProtocolCollection
		Me.m_Documents = New clsDocumentCollection
		Me.m_DeviceVariants = New clsDeviceVariantCollection
		Me.m_DatasetFormats = New clsDatasetFormatCollection
		Me.m_Classifications = New clsClassificationCollection
	End Sub

	''' <summary>
	''' Keeps the passed objects themselves rather than copies, so disposing this node disposes the
	''' passed icon and bitmap. The icon serves as both the shown and the saved icon. A Nothing
	''' collection other than identinfocol makes GetData throw inside its Try and return an empty
	''' string.
	''' </summary>
	Friend Sub New(ByVal classname As String, ByVal name As String, ByVal description As String, ByVal vendor As String, ByVal group As String, ByVal icon As System.Drawing.Icon,
									ByVal suppcol As IPACTwareProtocolCollection, ByVal reqcol As IPACTwareProtocolCollection, ByVal fdtversion As FDT_VERSION,
									ByVal uploaddownloadflag As Boolean, ByVal fulldtminformation As String, ByVal devicetypeid As String,
									ByVal doccol As IPACTwareDocumentCollection, ByVal devcol As IPACTwareDeviceVariantCollection, ByVal bitmap As System.Drawing.Bitmap,
									ByVal currentdatasetformat As IPACTwareDatasetFormat, ByVal datasetformatcol As IPACTwareDatasetFormatCollection,
									ByVal classificationcol As IPACTwareClassificationCollection, ByVal classificationdomain As String, ByVal id As String,
									ByVal identinfocol As clsCollection, ByVal iconpath As String, ByVal dtmversion As String, ByVal dtmversiondate As String)

		MyBase.New(id)
		Me.m_Classname = classname
		Me.m_FDTVersion = fdtversion
		Me.m_Name = name
		Me.m_Description = description
		Me.m_Vendor = vendor
		Me.m_Group = group
		Me.m_Icon = icon
		Me.m_PersistentIcon = icon
		Me.m_IconPath = iconpath
		Me.m_Bitmap = bitmap
		Me.m_SupportedProtocols = suppcol
		Me.m_RequiredProtocols = reqcol
		Me.m_UploadDownloadFlag = uploaddownloadflag
		Me.m_FullDtmInformation = fulldtminformation
		Me.m_DeviceTypeid = devicetypeid
		Me.m_Documents = doccol
		Me.m_DeviceVariants = devcol
		Me.m_CurrentDatasetFormat = currentdatasetformat
		Me.m_DatasetFormats = datasetformatcol
		Me.m_ClassificationDomain = classificationdomain
		Me.m_Classifications = classificationcol
		Me.m_IdentInfoCol = identinfocol
		Me.m_DtmVersion = dtmversion
		Me.m_DtmVersionDate = dtmversiondate

	End Sub

	''' <summary>
	''' Disposes the icon and bitmap only when disposing is True, but drops the references to
	''' collections and images in either case and reports True. m_Icon is not disposed separately
	''' because it refers to the same object as m_PersistentIcon.
	''' </summary>
	Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

		Dispose = False

		If disposing = True Then
			Try
				If Not Me.m_PersistentIcon Is Nothing Then Me.m_PersistentIcon.Dispose()
				If Not Me.m_Bitmap Is Nothing Then Me.m_Bitmap.Dispose()
			Catch ex As Exception
				modDebug.ShowExeption(ex)
			End Try
		End If

		Me.m_SupportedProtocols = Nothing
		Me.m_RequiredProtocols = Nothing
		Me.m_Documents = Nothing
		Me.m_DeviceVariants = Nothing
		Me.m_PersDataCol = Nothing
		Me.m_DatasetFormats = Nothing
		Me.m_CurrentDatasetFormat = Nothing
		Me.m_Classifications = Nothing
		Me.m_Icon = Nothing
		Me.m_PersistentIcon = Nothing
		Me.m_Bitmap = Nothing

		Return True

	End Function

	Friend ReadOnly Property FullDTMInformation() As String
		Get
			Return Me.m_FullDtmInformation
		End Get
	End Property
	Friend ReadOnly Property FDTVersion() As FDT_VERSION
		Get
			Return Me.m_FDTVersion
		End Get
	End Property
	Friend ReadOnly Property Classname() As String
		Get
			Return Me.m_Classname
		End Get
	End Property
	''' <summary>
	''' Returns the same stored value as DeviceTypeid, under another name.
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
			Return Me.m_IconPath
		End Get
	End Property

	''' <summary>
	''' Besides SetData, this is the only way to change the flag after construction. It neither sets
	''' m_Changed nor notifies sinks.
	''' </summary>
	Friend Sub SetUploadDownloadFlag(ByVal newvalue As Boolean)

		Me.m_UploadDownloadFlag = newvalue

	End Sub
	''' <summary>
	''' Only eTableInfo maps to a control name; every other type gives an empty string.
	''' </summary>
	Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareCatalogueNode.GetUserInterfaceProgId

		GetUserInterfaceProgId = ""

		Try
			modDebug.TraceIn()

			Select Case typ
				Case EnumUserinterfaceType.eTableInfo
					GetUserInterfaceProgId = "ctrlAbout"
				Case Else
			End Select
			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' The sink must also implement IPACTwareDescriptor, because its id is the key. If that cast
	''' fails, the outer handler reports it and False is returned. An exception from Add is ignored,
	''' so True comes back even when the sink was not stored.
	''' </summary>
	Public Function AddEventSink(ByVal sink As IPACTwareCatalogueNodeEvents) As Boolean Implements PWID.IPACTwareCatalogueNode.AddEventSink

		Dim desc As IPACTwareDescriptor

		AddEventSink = False

		Try
			modDebug.TraceIn()

			desc = sink
			Try
				Me.m_CallbackCol.Add(sink, desc.id,,)
			Catch ex As Exception

			End Try
			AddEventSink = True

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' Removes by the sink's descriptor id, so any stored sink with the same id is taken out.
	''' Returns True only when Remove does not throw.
	''' </summary>
	Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) As Boolean Implements PWID.IPACTwareCatalogueNode.RemoveEventSink

		Dim desc As IPACTwareDescriptor

		RemoveEventSink = False

		Try
			modDebug.TraceIn()

			desc = sink
			Try
				Me.m_CallbackCol.Remove(desc.id)
				RemoveEventSink = True
			Catch ex As Exception

			End Try

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' Returns the string stored under the descriptor's id. It returns an empty string when the
	''' lookup throws or finds nothing, and a failed lookup is not reported.
	''' </summary>
	Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwarePersistentData.GetPersistentData

		Dim data As clsDataSet

		GetPersistentData = ""

		Try
			modDebug.TraceIn()

			data = Nothing
			Try
				data = Me.m_PersDataCol.Item(Descriptor.id)
			Catch ex As Exception

			End Try
			If Not data Is Nothing Then GetPersistentData = data.Data

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' Stores data under the descriptor id, replacing any earlier entry. It then calls OnChange on
	''' each sink and marks the node changed.
	''' </summary>
	Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwarePersistentData.SetPersistentData

		Dim cbk As PWID.IPACTwareCatalogueNodeEvents
		Dim ds As clsDataSet
		Dim i As Long

		SetPersistentData = False

		Try
			modDebug.TraceIn()

			Try
				' Removing first lets the following Add act as a replace; any exception here is
				' ignored.
				Me.m_PersDataCol.Remove(Descriptor.id)
			Catch ex As Exception

			End Try
			ds = New clsDataSet(Descriptor.id, data)
			Me.m_PersDataCol.Add(ds, Descriptor.id,,)
			' If a sink throws, the remaining sinks are skipped, m_Changed is not set and False is
			' returned, although the new value is already stored.
			For i = 1 To Me.m_CallbackCol.Count
				cbk = Me.m_CallbackCol.Item(i)
				cbk.OnChange(Me)
			Next
			Me.m_Changed = True

			SetPersistentData = True

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	Public ReadOnly Property Description() As String Implements PWID.IPACTwareCatalogueNodeInfo.Description
		Get
			Return Me.m_Description
		End Get
	End Property

	''' <summary>
	''' Always Nothing; this node holds no device object.
	''' </summary>
	Public ReadOnly Property DeviceObject() As PWID.IPACTwareDevice Implements PWID.IPACTwareCatalogueNodeInfo.DeviceObject
		Get
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property DeviceTypeid() As String Implements PWID.IPACTwareCatalogueNodeInfo.DeviceTypeid
		Get
			Return Me.m_DeviceTypeid
		End Get
	End Property

	Public ReadOnly Property Group() As String Implements PWID.IPACTwareCatalogueNodeInfo.Group
		Get
			Return ""
		End Get
	End Property

	Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareCatalogueNodeInfo.Icon
		Get
			Return Me.m_Icon
		End Get
	End Property

	''' <summary>
	''' Not saved by GetData and not announced to sinks.
	''' </summary>
	Public Property Language() As Integer Implements PWID.IPACTwareCatalogueNodeInfo.Language
		Get
			Return Me.m_Language
		End Get
		Set(ByVal value As Integer)
			Me.m_Language = value
		End Set
	End Property

	Public ReadOnly Property Name() As String Implements PWID.IPACTwareCatalogueNodeInfo.Name
		Get
			Return Me.m_Name
		End Get
	End Property

	Public ReadOnly Property RequiredProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNodeInfo.RequiredProtocols
		Get
			Return Me.m_RequiredProtocols
		End Get
	End Property

	Public ReadOnly Property SupportedProtocols() As PWID.IPACTwareProtocolCollection Implements PWID.IPACTwareCatalogueNodeInfo.SupportedProtocols
		Get
			Return Me.m_SupportedProtocols
		End Get
	End Property

	Public ReadOnly Property Vendor() As String Implements PWID.IPACTwareCatalogueNodeInfo.Vendor
		Get
			Return Me.m_Vendor
		End Get
	End Property

	''' <summary>
	''' The setter notifies every sink, first with OnChange and then with OnVisible, and marks the
	''' node changed. This happens even when value equals the current one.
	''' </summary>
	Public Property Visible() As Boolean Implements PWID.IPACTwareCatalogueNodeInfo.Visible
		Get
			Return Me.m_Visible
		End Get
		Set(ByVal value As Boolean)
			Dim cbk As PWID.IPACTwareCatalogueNodeEvents
			Dim i As Long

			Try
				modDebug.TraceIn()


				Me.m_Visible = value
				For i = 1 To Me.m_CallbackCol.Count
					cbk = Me.m_CallbackCol.Item(i)
					cbk.OnChange(Me)
					cbk.OnVisible(Me, value)
				Next
				Me.m_Changed = True

				modDebug.TraceOut()

			Catch ex As Exception
				modDebug.ShowExeption(ex)
			End Try
		End Set
	End Property

	''' <summary>
	''' Always False for this class.
	''' </summary>
	ReadOnly Property PrivateNode() As Boolean Implements PWID.IPACTwareCatalogueNodeInfo1.PrivateNode
		Get
			Return False
		End Get
	End Property

	Public Function UseCaseSupported(ByVal usecase As PWID.PACTwareEnumDeviceUseCase) As Boolean Implements PWID.IPACTwareCatalogueNodeInfo1.UseCaseSupported

		UseCaseSupported = False

		Try
			modDebug.TraceIn()

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' True after SetPersistentData or a Visible change, until the next GetData or SetData that
	''' completes.
	''' </summary>
	Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
		Get
			Return Me.m_Changed
		End Get
	End Property

	''' <summary>
	''' Saves the node as a tagged text block that SetData can read back. Single values are written
	''' under fixed keys, and lists under numbered keys. On any exception the method reports it and
	''' returns "", and m_Changed stays as it was.
	''' </summary>
	Public Function GetData() As String Implements PWID.IPACTwareControlInformation.GetData

		Dim classification As PWID.IPACTwareClassification
		Dim datasetdata As clsDataSet
		Dim DocumentData As PWID.IPACTwareDocument
		Dim DatasetFormatData As PWID.IPACTwareDatasetFormat
		Dim i As Integer
		Dim identificationinformationdata As clsDeviceIdentification
		Dim protocol As PWID.IPACTwareProtocol
		Dim variantdata As PWID.IPACTwareDeviceVariant

		GetData = ""
		Try
			modDebug.TraceIn()

			' The writer fills this stream, and its bytes are decoded as UTF-8 only after
			' writer.Close and the end of the writer's Using block. MemoryStream.ToArray still
			' works after the stream is closed.
			Using ms As New System.IO.MemoryStream

				' The header carries the tag CATALOGUENODE and the current format version.
				Using writer As New Resources.PWDataWriter(ms, "CATALOGUENODE", CAKTVERSION)

					writer.AddData(CCAT_VERSION, CAKTVERSION)
					writer.AddData(CCAT_VISIBLE, Me.m_Visible)
					writer.AddData(CCAT_VENDOR, Me.m_Vendor)
					writer.AddData(CCAT_DESCRIPTION, Me.m_Description)
					writer.AddData(CCAT_DEVICETYPEID, Me.m_DeviceTypeid)
					writer.AddData(CCAT_GROUP, Me.m_Group)
					' m_PersistentIcon is written even when Nothing, unlike the bitmap on the next
					' line.
					writer.AddData(CCAT_ICON, Me.m_PersistentIcon)
					writer.AddData(CCAT_ICONPATH, Me.m_IconPath)
					If Not Me.m_Bitmap Is Nothing Then writer.AddData(CCAT_BITMAP, Me.m_Bitmap)
					writer.AddData(CCAT_NAME, Me.m_Name)
					writer.AddData(CCAT_UPLOADDOWNLOAD, Me.m_UploadDownloadFlag)
					' List entries are numbered from 1. Trim removes the leading space that Str
					' puts before positive numbers, so i = 2 gives the key RequiredProtocol2.
					' SetData stops at the first missing number, so the numbering must have no
					' gaps.
					For i = 1 To Me.m_RequiredProtocols.Count
						protocol = Me.m_RequiredProtocols.Item(i)
						writer.AddData(CCAT_REQPROTOCOL & Trim(Str(i)), protocol.Id)
						writer.AddData(CCAT_REQPROTOCOLNAME & Trim(Str(i)), protocol.Name)
					Next
					For i = 1 To Me.m_SupportedProtocols.Count
						protocol = Me.m_SupportedProtocols.Item(i)
						writer.AddData(CCAT_SUPPPROTOCOL & Trim(Str(i)), protocol.Id)
						writer.AddData(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), protocol.Name)
					Next
					' SetData uses the DocumentLabel key as the end marker for this list.
					For i = 1 To Me.m_Documents.Count
						DocumentData = Me.m_Documents.Item(i)
						' The enum is stored as an integer, and SetData turns it back into the
						' enum.
						writer.AddData(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), CInt(DocumentData.Classification))
						writer.AddData(CCAT_DOCUMENT_EXE & Trim(Str(i)), DocumentData.Exe)
						writer.AddData(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), DocumentData.ExeParameter)
						writer.AddData(CCAT_DOCUMENT_FILE & Trim(Str(i)), DocumentData.File)
						writer.AddData(CCAT_DOCUMENT_HELP & Trim(Str(i)), DocumentData.Help)
						writer.AddData(CCAT_DOCUMENT_LABEL & Trim(Str(i)), DocumentData.Label)
						writer.AddData(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), DocumentData.LanguageId)
						writer.AddData(CCAT_DOCUMENT_URL & Trim(Str(i)), DocumentData.Url)
					Next
					For i = 1 To Me.m_DeviceVariants.Count
						variantdata = Me.m_DeviceVariants.Item(i)
						writer.AddData(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), variantdata.Info)
						writer.AddData(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), variantdata.Name)
						writer.AddData(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), variantdata.OrderCode)
					Next
					' The current format uses the unnumbered keys, e.g. DatasetForamtId, while the
					' list entries below use DatasetForamtId1 and up. Both share a key stem
					' without clashing.
					If Me.m_CurrentDatasetFormat IsNot Nothing Then
						writer.AddData(CCAT_DATASETFORMAT_ID, Me.m_CurrentDatasetFormat.Id)
						writer.AddData(CCAT_DATASETFORMAT_DESCRIPTION, Me.m_CurrentDatasetFormat.Description)
						writer.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED, Me.m_CurrentDatasetFormat.FullySupported)
					End If
					For i = 1 To Me.m_DatasetFormats.Count
						DatasetFormatData = Me.m_DatasetFormats.Item(i)
						writer.AddData(CCAT_DATASETFORMAT_ID & Trim(Str(i)), DatasetFormatData.Id)
						writer.AddData(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), DatasetFormatData.Description)
						writer.AddData(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), DatasetFormatData.FullySupported)
					Next
					For i = 1 To Me.m_Classifications.Count
						classification = Me.m_Classifications.Item(i)
						writer.AddData(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), classification.Classification)
					Next
					writer.AddData(CCAT_CLASSIFICATIONDOMAIN, Me.m_ClassificationDomain)
					' The If covers the Nothing left by the parameterless constructor; in that
					' case the loop runs zero times.
					For i = 1 To If(Me.m_IdentInfoCol Is Nothing, 0, Me.m_IdentInfoCol.Count)
						identificationinformationdata = Me.m_IdentInfoCol.Item(i)
						writer.AddData(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), identificationinformationdata.Protid)
						writer.AddData(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), identificationinformationdata.Data)
					Next
					writer.AddData(CCAT_CLASSNAME, Me.m_Classname)
					' Written as an integer; SetData reads it back that way for any format version
					' other than 1.
					writer.AddData(CCAT_FDTVERSION, CInt(Me.m_FDTVersion))
					writer.AddData(CCAT_FULLDTMINFORMATION, Me.m_FullDtmInformation)
					writer.AddData(CCAT_DTMVERSION, Me.m_DtmVersion)
					writer.AddData(CCAT_DTMVERSIONDATE, Me.m_DtmVersionDate)

					' Persistent data entries follow all the node fields, paired as DataId n and
					' Data n.
					For i = 1 To Me.m_PersDataCol.Count
						datasetdata = Me.m_PersDataCol.Item(i)
						writer.AddData(CCAT_DATAID & Trim(Str(i)), datasetdata.Key)
						writer.AddData(CCAT_DATA & Trim(Str(i)), datasetdata.Data)
					Next

					' Close runs before m_Changed is cleared. An exception while closing therefore
					' leaves the node marked changed and GetData returns an empty string.
					writer.Close()
					Me.m_Changed = False

				End Using
				GetData = Text.Encoding.UTF8.GetString(ms.ToArray)

			End Using
			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	''' <summary>
	''' Parses text made by GetData and replaces the node's fields and collections one by one, using
	''' a default for each missing key. Fields are assigned as they are read. An exception midway is
	''' reported and leaves the earlier fields replaced, the later ones unchanged and m_Changed as
	''' it was. Sinks are not notified.
	''' </summary>
	Public Sub SetData(ByVal data As String) Implements PWID.IPACTwareControlInformation.SetData

		Dim AKTDatasetformatFullySupported As Boolean
		Dim AKTIDInfo As String
		Dim AKTIDInfoId As String
		Dim AKTInteger As Integer
		Dim AKTLong As Long
		Dim Classificationname As String
		Dim datasetformatdescription As String
		Dim datasetformatname As String
		Dim documentexe As String
		Dim documentexeparameter As String
		Dim documentfile As String
		Dim documenthelp As String
		Dim Documenttitle As String
		Dim Documenturl As String
		Dim Domainname As String
		Dim FDTVersionString As String
		Dim i As Integer
		Dim protocolname As String
		Dim protocolid As String
		Dim variantinfo As String
		Dim variantname As String
		Dim variantordercode As String
		Dim version As String
		Dim collist As clsProtocolCollection

		Try
			modDebug.TraceIn()

			modDebug.TraceOut()

			'Get Data 
			Using ms As New System.IO.MemoryStream(Text.Encoding.UTF8.GetBytes(data))

				Using reader As New Resources.PWDataReader(ms, True)

					'Declare
					protocolid = ""
					protocolname = ""
					AKTIDInfoId = ""
					AKTIDInfo = ""
					version = ""
					documentexe = ""
					documentexeparameter = ""
					documentfile = ""
					documenthelp = ""
					Documenttitle = ""
					Documenturl = ""
					variantinfo = ""
					variantname = ""
					variantordercode = ""
					datasetformatname = ""
					datasetformatdescription = ""
					Classificationname = ""
					FDTVersionString = ""
					Domainname = ""

					' A missing Version means format 1, which decides further down how FDTVersion
					' is read.
					reader.GetValue(CCAT_VERSION, version, "1")
					' Defaults apply when keys are missing: Visible and UploadDownload become
					' True, and Vendor becomes "<UNKNOWN>".
					reader.GetValue(CCAT_VISIBLE, m_Visible, True)
					reader.GetValue(CCAT_VENDOR, m_Vendor, "<UNKNOWN>")
					reader.GetValue(CCAT_DESCRIPTION, m_Description, "")
					reader.GetValue(CCAT_DEVICETYPEID, m_DeviceTypeid, "")
					reader.GetValue(CCAT_GROUP, m_Group, "")
					reader.GetValue(CCAT_ICON, m_PersistentIcon, Nothing)
					Me.m_Icon = m_PersistentIcon
					reader.GetValue(CCAT_ICONPATH, m_IconPath, "")
					' Stays Nothing when GetData skipped the bitmap.
					reader.GetValue(CCAT_BITMAP, m_Bitmap, Nothing)
					reader.GetValue(CCAT_NAME, m_Name, "")
					reader.GetValue(CCAT_UPLOADDOWNLOAD, m_UploadDownloadFlag, True)
					'Supported Protocol
					i = 1
					collist = New clsProtocolCollection
					Do
						reader.GetValue(CCAT_SUPPPROTOCOL & Trim(Str(i)), protocolid, Nothing)
						If protocolid Is Nothing Then
							Exit Do
						End If
						' protocolname is reread with default "" each time, so a missing name does
						' not carry over the previous entry's name.
						reader.GetValue(CCAT_SUPPPROTOCOLNAME & Trim(Str(i)), protocolname, "")

						collist.Add(New clsProtocol(protocolid, protocolname))
						i = i + 1
					Loop
					m_SupportedProtocols = collist

					i = 1
					collist = New clsProtocolCollection
					Do
						reader.GetValue(CCAT_REQPROTOCOL & Trim(Str(i)), protocolid, Nothing)
						If protocolid Is Nothing Then
							Exit Do
						End If
						reader.GetValue(CCAT_REQPROTOCOLNAME & Trim(Str(i)), protocolname, "")

						collist.Add(New clsProtocol(protocolid, protocolname))
						i = i + 1
					Loop
					m_RequiredProtocols = collist

					i = 1
					Dim DocumentCol As New clsDocumentCollection
					Do
						' The label, not the classification, decides where the document list ends.
						reader.GetValue(CCAT_DOCUMENT_LABEL & Trim(Str(i)), Documenttitle, Nothing)
						If Documenttitle Is Nothing Then Exit Do
						' A missing classification becomes 3, which the next line converts to the
						' enum.
						reader.GetValue(CCAT_DOCUMENT_CLASSIFICATION & Trim(Str(i)), AKTInteger, 3, True)
						Dim classi As PWID.PACTwareEnumDocumentClassification = AKTInteger
						reader.GetValue(CCAT_DOCUMENT_EXE & Trim(Str(i)), documentexe, "")
						reader.GetValue(CCAT_DOCUMENT_EXEPARAMETER & Trim(Str(i)), documentexeparameter, "")
						reader.GetValue(CCAT_DOCUMENT_FILE & Trim(Str(i)), documentfile, "")
						reader.GetValue(CCAT_DOCUMENT_HELP & Trim(Str(i)), documenthelp, "")
						reader.GetValue(CCAT_DOCUMENT_LANGUAGEID & Trim(Str(i)), AKTLong, 0L)
						reader.GetValue(CCAT_DOCUMENT_URL & Trim(Str(i)), Documenturl, "")
						DocumentCol.Add(New clsDocument(classi, documentexe, documentexeparameter, documentfile,
																						documenthelp, Documenttitle, AKTLong, Documenturl))
						i = i + 1
					Loop
					Me.m_Documents = DocumentCol

					i = 1
					Dim DeviceVariantCol As New clsDeviceVariantCollection
					Do
						reader.GetValue(CCAT_DEVICEVARIANT_NAME & Trim(Str(i)), variantname, Nothing)
						If variantname Is Nothing Then Exit Do
						reader.GetValue(CCAT_DEVICEVARIANT_INFO & Trim(Str(i)), variantinfo, "")
						reader.GetValue(CCAT_DEVICEVARIANT_ORDERCODE & Trim(Str(i)), variantordercode, "")
						DeviceVariantCol.Add(New clsDeviceVariant(variantname, variantinfo, variantordercode))
						i = i + 1
					Loop
					Me.m_DeviceVariants = DeviceVariantCol

					' Cleared first, so data without an unnumbered DatasetForamtId leaves no
					' current format from before.
					Me.m_CurrentDatasetFormat = Nothing
					reader.GetValue(CCAT_DATASETFORMAT_ID, datasetformatname, Nothing)
					If Not datasetformatname Is Nothing Then
						reader.GetValue(CCAT_DATASETFORMAT_DESCRIPTION, datasetformatdescription, "")
						reader.GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED, AKTDatasetformatFullySupported, False)
						Me.m_CurrentDatasetFormat = New clsDatasetFormat(AKTDatasetformatFullySupported, datasetformatname, datasetformatdescription)
					End If

					i = 1
					Dim DatasetFormatCol As New clsDatasetFormatCollection
					Do
						reader.GetValue(CCAT_DATASETFORMAT_ID & Trim(Str(i)), datasetformatname, Nothing)
						If datasetformatname Is Nothing Then Exit Do
						reader.GetValue(CCAT_DATASETFORMAT_DESCRIPTION & Trim(Str(i)), datasetformatdescription, "")
						reader.GetValue(CCAT_DATASETFORMAT_FULLYSUPPORTED & Trim(Str(i)), AKTDatasetformatFullySupported, False)
						DatasetFormatCol.Add(New clsDatasetFormat(AKTDatasetformatFullySupported, datasetformatname, datasetformatdescription))
						i = i + 1
					Loop
					Me.m_DatasetFormats = DatasetFormatCol

					i = 1
					Dim ClassificationCol As New clsClassificationCollection
					Do
						reader.GetValue(CCAT_CLASSIFICATION_CLASSIFICATION & Trim(Str(i)), Classificationname, Nothing)
						If Classificationname Is Nothing Then Exit Do
						ClassificationCol.Add(New clsClassification(Classificationname))
						i = i + 1
					Loop
					Me.m_Classifications = ClassificationCol

					reader.GetValue(CCAT_CLASSIFICATIONDOMAIN, m_ClassificationDomain, "")

					i = 1
					' Each item is keyed by its protocol id, which is how
					' GetIdentificationInformation finds it.
					Me.m_IdentInfoCol = New clsCollection
					Do
						reader.GetValue(CCAT_IDENTIFICATIONINFORMATION_PROTID & Trim(Str(i)), AKTIDInfoId, Nothing)
						If AKTIDInfoId Is Nothing Then Exit Do
						reader.GetValue(CCAT_IDENTIFICATIONINFORMATION & Trim(Str(i)), AKTIDInfo, "")
						Me.m_IdentInfoCol.Add(New clsDeviceIdentification(AKTIDInfoId, AKTIDInfo), AKTIDInfoId,,)
						i = i + 1
					Loop
					reader.GetValue(CCAT_CLASSNAME, m_Classname, "")
					' Format 1 stored FDTVersion as a string. The enum starts as FDT_1_2_0 and
					' becomes FDT_1_2_0_ADDENDUM when Val gives 1.2 or more. A missing key
					' defaults to "1.2" and so gives the addendum value, while "1.1" keeps
					' FDT_1_2_0.
					If version = "1" Then
						Me.m_FDTVersion = FDT_VERSION.FDT_1_2_0
						reader.GetValue(CCAT_FDTVERSION, FDTVersionString, "1.2")
						If Val(FDTVersionString) >= 1.2 Then Me.m_FDTVersion = FDT_VERSION.FDT_1_2_0_ADDENDUM
					Else
						' Later formats store the enum's integer. A missing key gives 0, which is
						' cast to the enum as it is.
						reader.GetValue(CCAT_FDTVERSION, AKTInteger, 0, True)
						m_FDTVersion = AKTInteger
					End If
					reader.GetValue(CCAT_FULLDTMINFORMATION, m_FullDtmInformation, "")
					reader.GetValue(CCAT_DTMVERSION, m_DtmVersion, "")
					reader.GetValue(CCAT_DTMVERSIONDATE, m_DtmVersionDate, "")
					i = 1
					' Replaced as a whole, so anything stored with SetPersistentData before this
					' call is lost.
					m_PersDataCol = New clsCollection
					Do
						reader.GetValue(CCAT_DATAID & Trim(Str(i)), AKTIDInfoId, Nothing)
						If AKTIDInfoId Is Nothing Then Exit Do
						reader.GetValue(CCAT_DATA & Trim(Str(i)), AKTIDInfo, "")
						Me.m_PersDataCol.Add(New clsDataSet(AKTIDInfoId, AKTIDInfo), AKTIDInfoId,,)
						i = i + 1
					Loop
					' Loading is not counted as a change, so the flag is cleared.
					Me.m_Changed = False

				End Using

			End Using

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Sub

	''' <summary>
	''' Reports True and holds no lock.
	''' </summary>
	Public Function LockData() As Boolean Implements PWID.IPACTwareControlInformation.LockData

		LockData = False

		Try
			modDebug.TraceIn()

			LockData = True

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor Implements PWID.IPACTwareCatalogueNodeInfo.ParentNode
		Get
			Return Nothing
		End Get
	End Property

	Public Function UnlockData() As Boolean Implements PWID.IPACTwareControlInformation.UnlockData


	End Function

	''' <summary>
	''' Reports the classname, the same string ProgId returns.
	''' </summary>
	Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
		Get
			Return Classname
		End Get
	End Property

	''' <summary>
	''' Looks up by protocol id. If m_IdentInfoCol is Nothing or the lookup throws, the outer
	''' handler reports it and an empty string comes back. GetPersistentData, by contrast, ignores a
	''' failed lookup silently.
	''' </summary>
	Public Function GetIdentificationInformation(ByVal protocollid As String) As String Implements PWID.IPACTwareCatalogueNodeIdentInfo.GetIdentificationInformation

		Dim idinfo As clsDeviceIdentification

		GetIdentificationInformation = ""
		Try
			modDebug.TraceIn()

			idinfo = Me.m_IdentInfoCol.Item(protocollid)
			If Not idinfo Is Nothing Then GetIdentificationInformation = idinfo.Data

			modDebug.TraceOut()

		Catch ex As Exception
			modDebug.ShowExeption(ex)
		End Try

	End Function

	Public ReadOnly Property ClassificationDomain() As String Implements PWID.IPACTwareCatalogueNodeInfo.ClassificationDomain
		Get
			Return Me.m_ClassificationDomain
		End Get
	End Property

	Public ReadOnly Property Classifications() As PWID.IPACTwareClassificationCollection Implements PWID.IPACTwareCatalogueNodeInfo2.Classifications
		Get
			Return Me.m_Classifications
		End Get
	End Property

	Public ReadOnly Property CurrentDatasetFormat() As PWID.IPACTwareDatasetFormat Implements PWID.IPACTwareCatalogueNodeInfo2.CurrentDatasetFormat
		Get
			Return Me.m_CurrentDatasetFormat
		End Get
	End Property

	Public ReadOnly Property DataSetFormats() As PWID.IPACTwareDatasetFormatCollection Implements PWID.IPACTwareCatalogueNodeInfo2.DataSetFormats
		Get
			Return Me.m_DatasetFormats
		End Get
	End Property

	Public ReadOnly Property DeviceBitmap() As System.Drawing.Bitmap Implements PWID.IPACTwareCatalogueNodeInfo2.DeviceBitmap
		Get
			Return Me.m_Bitmap
		End Get
	End Property

	Public ReadOnly Property DeviceVariants() As PWID.IPACTwareDeviceVariantCollection Implements PWID.IPACTwareCatalogueNodeInfo2.DeviceVariants
		Get
			Return Me.m_DeviceVariants
		End Get
	End Property

	Public ReadOnly Property Documents() As PWID.IPACTwareDocumentCollection Implements PWID.IPACTwareCatalogueNodeInfo2.Documents
		Get
			Return Me.m_Documents
		End Get
	End Property

	Public ReadOnly Property ProgId() As String Implements PWID.IPACTwareCatalogueNodeInfo2.ProgId
		Get
			Return Me.m_Classname
		End Get
	End Property

	''' <summary>
	''' Maps the three named FDT versions to display strings and uses the enum's ToString text for
	''' any other value. For example, format-1 data with FDTVersion "1.2" gives "1.2.0 Addendum".
	''' </summary>
	Public ReadOnly Property SpecVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo2.SpecVersion
		Get

			SpecVersion = ""

			Select Case Me.m_FDTVersion
				Case FDT_VERSION.FDT_1_2_0
					SpecVersion = "1.2.0"
				Case FDT_VERSION.FDT_1_2_0_ADDENDUM
					SpecVersion = "1.2.0 Addendum"
				Case FDT_VERSION.FDT_1_2_1
					SpecVersion = "1.2.1"
				Case Else
					SpecVersion = Me.m_FDTVersion.ToString()

			End Select

		End Get
	End Property
	''' <summary>
	''' Set only by the Friend constructor or SetData; it is empty when the saved text lacks the
	''' key.
	''' </summary>
	Public ReadOnly Property DTMVersion() As String Implements PWID.IPACTwareCatalogueNodeInfo3.DTMVersion
		Get
			Return Me.m_DtmVersion
		End Get
	End Property
	Public ReadOnly Property DTMVersionDate() As String Implements PWID.IPACTwareCatalogueNodeInfo3.DTMVersionDate
		Get
			Return Me.m_DtmVersionDate
		End Get
	End Property

End Class
