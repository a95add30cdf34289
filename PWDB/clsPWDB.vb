' Serves as the kernel's project database. It keeps two keyed collections: one for event sinks and
' one for persistent objects, each keyed by descriptor id. It also picks project and template file
' names through file dialogs. Saving goes to a lazily built save helper, while loading is a
' two-step job: LoadData or OpenTemplate only records m_Filename, and the kernel later calls
' StartAction, which picks a loader by file extension and reads that name. Initialise must run
' first because it sets the kernel references, the language and the action-provider registration
' that the other members rely on. Terminate undoes them.
Imports System.Xml
Imports PWUtil4
Imports PWID

Public Class clsPWDB
    Inherits clsPWBase
    Implements IPACTwareDatabase, IPACTwareDatabaseInt, IPACTwareAsyncActionProvider

#Region " Declaration "

    ' Project Related
    Private Const CPROJ_HEAD As String = "PACTwareProject"
    Private Const CPROJ_MAIN As String = "PACTware"
    Private Const CPROJ_VERSION As String = "Version"
    Private Const CPROJ_CREATORVERSION As String = "CreatorVersion"
    Private Const CPROJ_CREATOR As String = "Creator"
    Private Const CPROJ_CREATORID As String = "CreatorId"
    Private Const CPROJ_NODES As String = "ProjectNodes"
    Private Const CPROJ_NODE As String = "ProjectNode"
    Private Const CPROJ_NODEID As String = "NodeId"
    Private Const CPROJ_NODETYPE As String = "NodeTypeId"
    Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
    Private Const CPROJ_PARENTNODE As String = "ParentNode"
    Private Const CPROJ_DATAELEMENT As String = "NodeData"
    Private Const CPROJ_DATAATTRIBUTE As String = "Data"

    ''' <summary>
    ''' Language file name handed to clsLanguage in Initialise.
    ''' </summary>
    Private Const LANGDESFILE As String = "PWDBLNG"            'Language Filename ohne Extent

    ''' <summary>
    ''' Registered event sinks, keyed by each sink's descriptor id and shared with other classes
    ''' through CallbackCol.
    ''' </summary>
    Private m_CallbackCol As New clsCollection
    ''' <summary>
    ''' Registered persistent objects, keyed by descriptor id and shared through PersistentCol.
    ''' </summary>
    Private m_PersistentCol As New clsCollection

    ''' <summary>
    ''' Set only while StartAction runs a load and cleared right after, so CancelAction reaches a
    ''' loader only during a load.
    ''' </summary>
    Private m_LoadProject As clsLoadProject
    Private m_SaveProject As clsSaveProject
    ''' <summary>
    ''' File chosen by LoadData or OpenTemplate; StartAction and Caption read it later.
    ''' </summary>
    Private m_Filename As String

    ''' <summary>
    ''' Starts at the user's documents folder and follows the folder of the last project loaded or
    ''' saved; template files do not move it.
    ''' </summary>
    Private m_LastDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

#End Region

    Public Sub New()
        SetLanguage()
    End Sub

    Private Sub SetLanguage()
        Dim name As String = TypeName(Me)
    End Sub

    Friend ReadOnly Property CallbackCol() As clsCollection
        Get
            Return m_CallbackCol
        End Get
    End Property

    Friend ReadOnly Property PersistentCol() As clsCollection
        Get
            Return m_PersistentCol
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return CCLASSID_PWDB
        End Get
    End Property
    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWDB
        End Get
    End Property

    ''' <summary>
    ''' The sink must also implement IPACTwareDescriptor; if it does not, the cast throws, the outer
    ''' handler shows the error and the result stays False. Any failure inside Add is swallowed and
    ''' the method still reports True.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareDatabaseEvents) As Boolean Implements PWID.IPACTwareDatabase.AddEventSink
        AddEventSink = False
        Try
            TraceIn()

            Dim descriptor As IPACTwareDescriptor = CType(sink, IPACTwareDescriptor)
            Try
                m_CallbackCol.Add(sink, descriptor.id, Nothing, Nothing)
            Catch e As Exception
            End Try
            AddEventSink = True

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareDatabaseEvents) As Boolean Implements PWID.IPACTwareDatabase.RemoveEventSink
        RemoveEventSink = False
        Try
            TraceIn()

            Dim descriptor As IPACTwareDescriptor = CType(sink, IPACTwareDescriptor)

            Try
                m_CallbackCol.Remove(descriptor.id)
                RemoveEventSink = True
            Catch e As Exception
            End Try
            RemoveEventSink = True

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    Public Function LockData(ByVal srcobj As PWID.IPACTwareDescriptor, ByVal destobj As PWID.IPACTwareDescriptor) As Boolean Implements PWID.IPACTwareDatabase.LockData
        LockData = False
        Try
            TraceIn()


            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    Public Function UnLockData(ByVal srcobj As PWID.IPACTwareDescriptor, ByVal destobj As PWID.IPACTwareDescriptor) As Boolean Implements PWID.IPACTwareDatabase.UnLockData
        UnLockData = False
        Try
            TraceIn()


            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' data.id is read inside the inner Try. A failure there, including one from a Nothing
    ''' argument, is swallowed and the method still returns True.
    ''' </summary>
    Public Function AddPersistentObject(ByVal data As PWID.IPACTwareDescriptor) As Boolean Implements PWID.IPACTwareDatabase.AddPersistentObject
        AddPersistentObject = False
        Try
            TraceIn()


            Try
                m_PersistentCol.Add(data, data.id, Nothing, Nothing)
            Catch e As Exception
            End Try
            AddPersistentObject = True

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' Removes by the object's id; as in AddPersistentObject, a failed removal is swallowed and
    ''' True is returned.
    ''' </summary>
    Public Function RemovePersistentObject(ByVal data As PWID.IPACTwareDescriptor) As Boolean Implements PWID.IPACTwareDatabase.RemovePersistentObject
        RemovePersistentObject = False
        Try
            TraceIn()


            Try
                m_PersistentCol.Remove(data.id)
            Catch e As Exception
            End Try
            RemovePersistentObject = True

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function



    'Kernel interface
    '----------------
    Public Function Initialise(ByVal kernel As PWID.IPACTwareKernel) As Boolean Implements PWID.IPACTwareDatabaseInt.Initialise
        ' The language object is replaced before any kernel cast. If the kernel lacks one of the
        ' required interfaces, the cast throws and Initialise returns False, but PACTware and
        ' MainLanguage have already been replaced.
        Initialise = False
        Try
            TraceIn()

            PACTware = New clsPACTware
            MainLanguage = New clsLanguage(PACTware, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", 1031)
            ' Switches the new language object to the kernel's current language id.
            MainLanguage.SetLanguageLcid(kernel.Language, False)        'reset language to quanevel language

            PWBO = kernel
            PWBO3 = CType(kernel, PWID.IPACTwareKernel3)
            PWBOError = CType(kernel, PWID.IPACTwareErrorHandler)
            PWBOLog = CType(kernel, PWID.IPACTwareLog)
            PWBOInt = CType(kernel, PWID.IPACTwareKernelInt)

            ' Registers this object as an asynchronous action provider, so the kernel can later
            ' call StartAction, CancelAction and Caption.
            CType(PWBO, PWID.IPACTwareLoadAction).AddActionProvider(Me)

            PWPOUiKernel = PWBO.UserInterface
            PWPOWindowCol = CType(PWBO.UserInterface, PWID.IPACTwareWindowCollection)


            Initialise = True

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' The provider is unregistered before PWBO is cleared; in the reverse order the cast on PWBO
    ''' would fail and the registration would stay.
    ''' </summary>
    Public Sub Terminate() Implements PWID.IPACTwareDatabaseInt.Terminate
        Try
            TraceIn()

            CType(PWBO, PWID.IPACTwareLoadAction).RemoveActionProvider(Me)

            PWBO = Nothing
            PWBO3 = Nothing
            PWBOError = Nothing
            PWBOLog = Nothing
            PWBOInt = Nothing

            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing


            ' Dropping the helpers means the next save after a new Initialise builds a fresh
            ' clsSaveProject.
            m_LoadProject = Nothing
            m_SaveProject = Nothing

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Sub

    'Database interface
    '------------------
    Public Property Language() As Integer Implements PWID.IPACTwareDatabaseInt.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            MainLanguage.SetLanguageLcid(Value, False)
        End Set
    End Property

    ''' <summary>
    ''' No file is read here; the method only fixes m_Filename for the later StartAction. A
    ''' non-empty name is taken as it is, without checking that it exists. With an empty name a
    ''' dialog is shown, and cancelling returns False and leaves m_Filename unchanged.
    ''' </summary>
    Public Function LoadData(ByVal name As String) As Boolean Implements PWID.IPACTwareDatabaseInt.LoadData
        LoadData = False
        Try
            TraceIn()

            If name = "" Then
                Dim fDlg = New System.Windows.Forms.OpenFileDialog
                With fDlg
                    .InitialDirectory = m_LastDirectory
                    ' The first filter entry joins the PW4, PW3 and PW extensions, so all three
                    ' project formats show together.
                    .Filter = "PACTware|*.PW4;*.PW3;*.PW|PACTware Template (*.TPW)|*.TPW|PACTware 4.x (*.PW4)|*.PW4|PACTware 3.x (*.PW3)|*.PW3|PACTware 2.x (*.PW)|*.PW"

                    If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                        m_Filename = .FileName
                        If m_Filename <> "" Then
                            Dim file_extend As String = clsFile.GetExtension(m_Filename)
                            ' Case-insensitive, so a file ending in .tpw is also treated as a
                            ' template and keeps m_LastDirectory as it was.
                            If String.Compare(file_extend, "TPW", True) <> 0 Then
                                m_LastDirectory = clsFile.GetPath(m_Filename)
                            End If
                        End If
                        LoadData = True
                    End If
                End With
            Else
                m_Filename = name
                LoadData = True
            End If

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    Public Function SaveData(ByVal name As String) As Boolean Implements PWID.IPACTwareDatabaseInt.SaveData
        SaveData = False
        Try
            TraceIn()

            Dim filename As String = ""

            ' Upper-cased so it can be matched exactly against the extension constants in the test
            ' and the Select below.
            Dim fileextend As String = clsFile.GetExtension(name).ToUpper

            ' An empty name and the older PW and PW3 formats (but no "~$" safe copy) go through the dialog. This
            ' way an old-format file is saved as a new PW4 file and not overwritten.
            If name = "" Or ((fileextend = CEXT_PW24 Or fileextend = CEXT_PW30) And Not clsFile.StripPath(name).StartsWith("~$")) Then
                Dim fDlg = New System.Windows.Forms.SaveFileDialog
                With fDlg
                    .Filter = "PACTware 4.x (*.PW4)|*.PW4|PACTware Template (*.TPW)|*.TPW"
                    .FilterIndex = 0
                    .InitialDirectory = m_LastDirectory
                    Select Case fileextend
                        Case CEXT_PW24, CEXT_PW30
                            ' Proposes the same path in the current format by cutting off as many
                            ' trailing characters as the extension has and appending CEXT_CURRENT
                            ' in their place.
                            .FileName = name.Substring(0, name.Length - fileextend.Length) & CEXT_CURRENT
                    End Select
                    If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                        SaveData = True
                    End If

                    If SaveData = True Then
                        filename = .FileName
                        fileextend = clsFile.GetExtension(filename)
                        ' Case-insensitive checks; any other extension gets ".PW4" added, so a
                        ' typed "plant.xml" becomes "plant.xml.PW4".
                        If Not (String.Compare(fileextend, CEXT_CURRENT, True) = 0) And Not (String.Compare(fileextend, "TPW", True) = 0) Then
                            filename &= ".PW4"
                        End If

                        ' Roles at or below Operator may not overwrite an existing file, and the
                        ' save is aborted. This rests on the enum order, where lower values mean
                        ' lower roles. It applies only to names chosen in the dialog.
                        If PWBO.UserRole <= PACTwareEnumUserRole.ID_USER_OPERATOR Then
                            If clsFile.FileExist(filename) Then
                                ShowMessage(MSG_OVERWRITE_EXISTING_NOT_ALLOWED, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                                SaveData = False
                            End If
                        End If
                    End If
                End With
            Else
                ' A passed-in name in the current format, a template or a "~$" copy is saved
                ' directly, with no dialog and no overwrite check for the user role.
                filename = name
                SaveData = True
            End If

            If SaveData Then
                fileextend = clsFile.GetExtension(filename)
                ' Saving a template or a "~$" safe copy leaves the last folder alone, so the project
                ' dialogs keep opening in the project folder.
                If Not (String.Compare(fileextend, "TPW", True) = 0) And Not clsFile.StripPath(filename).StartsWith("~$") Then
                    ' dont save last used path when save templates
                    m_LastDirectory = clsFile.GetPath(filename)
                End If

                ' The save helper is built on first use and reused by later saves and by
                ' SaveTemplate until Terminate clears it.
                If m_SaveProject Is Nothing Then
                    m_SaveProject = New clsSaveProject(Me)
                End If

                ' The method's result becomes the helper's result, so a failed write reports False
                ' even after a valid name was chosen.
                SaveData = m_SaveProject.SaveProject(filename)

            End If

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' Writes one node into the project file that the kernel reports as the current project,
    ''' leaving the other entries as they are. The file must already exist and carry the matching
    ''' version header. If the node's parent has no entry yet, the parent is written first by a
    ''' recursive call, and the file is loaded again. The node's entry is then found by NodeId or
    ''' appended, refilled, and the whole document is written back. A Nothing node returns False
    ''' without a message.
    ''' </summary>
    Public Function SaveSingleProjectNode(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareDatabaseInt.SaveSingleProjectNode
        SaveSingleProjectNode = False
        Dim xmlH As XmlElement
        Dim xmlE As XmlElement
        Dim xmlNode As XmlElement
        Dim file As String
        Dim pwVersion As String
        Dim nodeID As String
        Try
            TraceIn()

            Dim pwDocXml As New clsXml
            Dim writer As XmlTextWriter = Nothing
            If node IsNot Nothing Then
                nodeID = CType(node, PWID.IPACTwareDescriptor).id
                file = PWBO.Project().Name
                ' An unnamed project or a missing file gives MSG_PROJECT_NOT_SAVED, since there is
                ' no file to patch.
                SaveSingleProjectNode = (file <> "")
                If SaveSingleProjectNode Then
                    SaveSingleProjectNode = clsFile.FileExist(file)
                End If
                If Not SaveSingleProjectNode Then
                    ShowMessage(MSG_PROJECT_NOT_SAVED, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                Else
                    'load project file
                    Try
                        pwDocXml.Load(file)
                    Catch x As Exception
                        ShowMessage(MSG_FILE_LOADERR, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, file & "|" & x.Message)
                        SaveSingleProjectNode = False
                    End Try
                End If
                If SaveSingleProjectNode Then
                    'is file a quanevel file
                    If SaveSingleProjectNode Then
                        pwVersion = pwDocXml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_VERSION, Nothing, "")

                        ' Only files whose PACTware/Version header reads "3" take single-node
                        ' writes. A missing header gives "" and is rejected like any other value.
                        SaveSingleProjectNode = (pwVersion = CPROJECTVERSION)
                    End If

                    'valide quanevel version
                    If Not SaveSingleProjectNode Then
                        ShowMessage(MSG_INV_FILE_VERSION, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                    End If
                End If

                If SaveSingleProjectNode Then
                    Try
                        Dim parentObj As Object
                        Dim parentNode As PWID.IPACTwareProjectNode
                        Dim parentNodeID As String
                        ' The ProjectNodes container; its direct children are the ProjectNode
                        ' entries searched below.
                        xmlNode = pwDocXml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES, Nothing)
                        parentObj = CType(node, PWID.IPACTwarePersistentData).ParentNode
                        If TypeOf (parentObj) Is PWID.IPACTwareProjectNode Then
                            parentNode = CType(parentObj, PWID.IPACTwareProjectNode)
                        Else
                            parentNode = Nothing
                        End If
                        ' A node whose parent is not a project node needs no parent entry, so the
                        ' check is skipped for it.
                        If parentNode IsNot Nothing Then
                            parentNodeID = CType(parentNode, PWID.IPACTwareDescriptor).id
                            xmlE = Nothing

                            xmlH = pwDocXml.GetFirstChildElement(xmlNode)
                            ' Linear scan over the siblings, stopping at the first entry whose
                            ' NodeId attribute equals the parent's id.
                            While (xmlH Is Nothing) = False And xmlE Is Nothing
                                If parentNodeID = pwDocXml.GetInformation(CPROJ_NODEID, xmlH, "") Then
                                    xmlE = xmlH
                                Else
                                    xmlH = pwDocXml.GetNextElement(xmlH)
                                End If
                            End While
                            If xmlE Is Nothing Then
                                ' The recursion climbs one level per call until it reaches a
                                ' parent that is already stored or has no project-node parent. The
                                ' recursive call rewrites the file, so the document is loaded
                                ' again to include the new parent entry.
                                SaveSingleProjectNode = SaveSingleProjectNode(parentNode)
                                If SaveSingleProjectNode = True Then
                                    pwDocXml.Load(file)
                                End If
                            End If
                        End If
                    Catch x As Exception
                        ShowMessage(MSG_FILESAVE_ERR, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, x.Message)
                        SaveSingleProjectNode = False
                        Try
                            writer.Close()
                        Catch
                        End Try
                    End Try
                End If

                If SaveSingleProjectNode Then
                    'create, save & add node
                    Try
                        xmlNode = pwDocXml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES, Nothing)
                        xmlE = Nothing

                        xmlH = pwDocXml.GetFirstChildElement(xmlNode)
                        While xmlH IsNot Nothing And xmlE Is Nothing
                            If nodeID = pwDocXml.GetInformation(CPROJ_NODEID, xmlH, "") Then
                                xmlE = xmlH
                            Else
                                xmlH = pwDocXml.GetNextElement(xmlH)
                            End If
                        End While

                        ' A new node is appended at the end. An existing entry is emptied of its
                        ' attributes and child elements and refilled, so it keeps its place in the
                        ' file and is not duplicated.
                        If xmlE Is Nothing Then
                            xmlE = pwDocXml.AddElement(xmlNode, CPROJ_NODE)
                        Else
                            xmlE.Attributes.RemoveAll()
                            xmlH = CType(xmlE.FirstChild, XmlElement)
                            While Not xmlH Is Nothing
                                xmlE.RemoveChild(xmlH)
                                xmlH = CType(xmlE.FirstChild, XmlElement)
                            End While
                        End If

                        pwDocXml.AddAttribute(xmlE, CPROJ_NODEID, nodeID)
                        pwDocXml.AddAttribute(xmlE, CPROJ_NODETYPE, CType(node, PWID.IPACTwareDescriptor).typ)
                        ' The base type attribute holds the descriptor id of the catalogue entry's
                        ' device object, not a type name.
                        pwDocXml.AddAttribute(xmlE, CPROJ_NODEBASETYPE, CType(node.CatalogueObject.DeviceObject, PWID.IPACTwareDescriptor).id)
                        pwDocXml.AddAttribute(xmlE, CPROJ_PARENTNODE, CType(node, PWID.IPACTwarePersistentData).ParentNode.id)

                        'process handling of data
                        xmlH = pwDocXml.AddElement(xmlE, CPROJ_DATAELEMENT)
                        ' The node's whole persistent data goes into one Data attribute of a
                        ' NodeData child; XmlDocument escapes it when the document is written.
                        pwDocXml.AddAttribute(xmlH, CPROJ_DATAATTRIBUTE, CType(node, PWID.IPACTwarePersistentData).GetData())

                        ' Overwrites the project file. A Nothing encoding makes XmlTextWriter use
                        ' UTF-8, and the output is indented by two spaces per level.
                        writer = New XmlTextWriter(file, Nothing)
                        writer.Formatting = Formatting.Indented
                        writer.Indentation = 2
                        pwDocXml.Save(writer)
                        writer.Close()
                    Catch x As Exception
                        ShowMessage(MSG_FILESAVE_ERR, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, x.Message)
                        SaveSingleProjectNode = False
                        Try
                            writer.Close()
                        Catch
                        End Try
                    End Try
                End If

            End If
            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' Works like LoadData with a dialog but starts in the template folder and never changes
    ''' m_LastDirectory; it also only records the file for StartAction.
    ''' </summary>
    Public Function OpenTemplate() As Boolean Implements PWID.IPACTwareDatabaseInt.OpenTemplate
        OpenTemplate = False
        Try
            TraceIn()

            Dim fDlg = New System.Windows.Forms.OpenFileDialog
            With fDlg
                .InitialDirectory = PACTware.TemplatePath()
                .Filter = "PACTware Template (*.TPW)|*.TPW"

                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    m_Filename = .FileName()
                    OpenTemplate = True
                End If
            End With

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' Always asks for a name in the template folder and adds ".TPW" when missing. It applies the
    ''' same role rule as SaveData: at or below Operator an existing file is not overwritten. It
    ''' leaves m_LastDirectory unchanged and shares the save helper.
    ''' </summary>
    Public Function SaveTemplate() As Boolean Implements PWID.IPACTwareDatabaseInt.SaveTemplate
        SaveTemplate = False
        Try
            TraceIn()

            Dim filename As String = ""
            Dim fDlg = New System.Windows.Forms.SaveFileDialog

            With fDlg
                .InitialDirectory = PACTware.TemplatePath()
                .Filter = "PACTware Template (*.TPW)|*.TPW"
                .FilterIndex = 0

                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    filename = .FileName()
                    Dim fileextend As String = clsFile.GetExtension(filename)
                    If Not (String.Compare(fileextend, "TPW", True) = 0) Then
                        filename &= ".TPW"
                    End If

                    SaveTemplate = True

                    If PWBO.UserRole <= PACTwareEnumUserRole.ID_USER_OPERATOR Then
                        If clsFile.FileExist(filename) Then
                            ShowMessage(MSG_OVERWRITE_EXISTING_NOT_ALLOWED, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                            SaveTemplate = False
                        End If
                    End If

                End If
            End With

            If SaveTemplate Then
                If m_SaveProject Is Nothing Then
                    m_SaveProject = New clsSaveProject(Me)
                End If

                SaveTemplate = m_SaveProject.SaveProject(filename)
            End If

            TraceOut(Nothing)
        Catch ue As Exception
            ShowExeption(ue)
        End Try
    End Function

    ''' <summary>
    ''' refid is not checked; any running load is cancelled, and outside a load this does nothing.
    ''' </summary>
    Public Sub CancelAction(ByVal refid As String) Implements PWID.IPACTwareAsyncActionProvider.CancelAction
        If Not m_LoadProject Is Nothing Then
            m_LoadProject.SetCancel()
        End If
    End Sub

    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareAsyncActionProvider.Caption
        Get
            ' Shortens long paths: if GetPath returns "C:\Data\Plants" for
            ' "C:\Data\Plants\Line1.PW4", the text ends in "<C:\Data\Plan ... \Line1.PW4>"; paths
            ' of 12 characters or fewer appear in full.
            Return MainLanguage.GetString("clsLoadProject", "LoadDatafile", "Lade Datendatei") &
                    " <" & Mid(clsFile.GetPath(m_Filename), 1, 12) & " ... \" & clsFile.StripPath(m_Filename) & ">"
        End Get
    End Property

    Public Function StartAction(ByVal refid As String, ByVal events As PWID.IPACTwareAsyncActionEvents) As Boolean Implements PWID.IPACTwareAsyncActionProvider.StartAction
        Dim result As Boolean = False
        ' The extension is upper-cased to match the constants. Only the PW2 and PW3 extensions get
        ' their own loaders; PW4, TPW and any other extension go to the PW4 loader.
        Dim extend As String = UCase(clsFile.GetExtension(m_Filename))
        If extend = CEXT_PW24 Then
            m_LoadProject = New clsLoadProjectPW2(Me)
        ElseIf extend = CEXT_PW30 Then
            m_LoadProject = New clsLoadProjectPW3(Me)
        Else
            m_LoadProject = New clsLoadProjectPW4(Me)
        End If
        Try
            result = m_LoadProject.LoadProject(m_Filename, events, refid)
        Catch ex As Exception
            ' A loader exception is shown as a load error with the file name and message, and
            ' result stays False.
            ShowMessage(MSG_FILE_LOADERR, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, m_Filename & "|" & ex.Message)
        End Try
        ' The loader is released before the kernel is told that the action ended, so a late
        ' CancelAction finds nothing to cancel.
        m_LoadProject = Nothing
        events.OnEndAction(refid, result)
        Return result
    End Function
End Class
