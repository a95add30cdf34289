''' <summary>
''' Hosts a device manager's user interface for one function of a project node, or performs that
''' function directly when it needs no hosted window. IPACTwareControl_Initialise parses the
''' type-info XML, reads the function id, refuses a duplicate by showing the window that already
''' exists, and calls DetermineUi, which returns True only when a control must be embedded. OnLoad
''' then creates either a .NET or an ActiveX container, based on a registry value, and calls
''' CreateFdtControl; that method loads the control through LoadControl and sets the caption, or on
''' failure marks the window for self-release. The delete block that Initialise sets on the source
''' node is lifted on failure or after OnLoad, and Unload lets an ActiveX UI agree before
''' OnUnloadControl tears everything down.
''' </summary>
Public Class ctrlParameter

    Implements PWID.IPACTwareWindowEvents

    ''' <summary>
    ''' UI kinds chosen by DetermineUi. MIME, APP and FUNCTION are carried out at once and make
    ''' DetermineUi return False. UITYPE_UI returns True so a window is built. UITYPE_NOTHING is
    ''' always overwritten when the UI is not forced.
    ''' </summary>
    Private Const UITYPE_NOTHING = 0
    Private Const UITYPE_MIME = 1
    Private Const UITYPE_UI = 2
    Private Const UITYPE_APP = 3
    Private Const UITYPE_FUNCTION = 4

    ''' <summary>
    ''' Set from the same eventsink object as m_PWEvent during initialisation, and cleared in
    ''' OnUnloadControl.
    ''' </summary>
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_PWEvent As PWID.IPACTwareControlEvents
    Private m_Source As PWID.IPACTwareProjectNode
    ''' <summary>
    ''' OnLoad creates exactly one of these two containers and leaves the other Nothing; every later
    ''' method branches on which one is non-Nothing.
    ''' </summary>
    Private m_VBDtmUiContainer As AxPACTwareHelper.AxctrlControlContainer = Nothing
    Private m_DtmUiContainer As ctrlDtmUiContainer = Nothing
    ''' <summary>
    ''' Parsed type info. DetermineUi reads its root element name and entries such as resizable,
    ''' hasGUI and path.
    ''' </summary>
    Private m_Xml As PWUtil4.clsXml
    ''' <summary>
    ''' Written by DetermineUi and read by LoadControl, which only loads a control when the value is
    ''' UITYPE_UI.
    ''' </summary>
    Private m_UiTyp As Integer
    ''' <summary>
    ''' ProgId of the ActiveX UI. It may be filled by DetermineUi, or lazily by LoadControl when
    ''' still empty.
    ''' </summary>
    Private m_ClsName As String
    Private m_FuncId As Long
    ''' <summary>
    ''' True when loading the control failed. The window then unloads itself on its OnLoad event,
    ''' UnloadValid agrees, and Unload skips the ActiveX release handshake.
    ''' </summary>
    Private m_bReleaseWindow As Boolean
    Private m_Typ As PWID.PACTwareEnumUserinterfaceType
    Private m_TypInfo As String
    Private m_Language As PWUtil4.clsControlLanguageHelper

    ''' <summary>
    ''' Thread that constructed this control; LoadControl compares it with the current thread to
    ''' decide whether the resize must be marshalled.
    ''' </summary>
    Private mThread As Threading.Thread

    Dim m_CreateFDTControlDelegate As CreateFDTControlDelegate
    Delegate Sub CreateFDTControlDelegate()

    Dim m_UpdateSizeableStateDelegate As UpdateSizeableStateDelegate
    Delegate Sub UpdateSizeableStateDelegate(ByVal defaultsizeable As Boolean)

    ''' <summary>
    ''' Set by DetermineUi from the XML flags and consumed by UpdateSizeableState.
    ''' </summary>
    Private m_CtrlSizeable As CONTROL_SIZEABLE = CONTROL_SIZEABLE.UNKNOWN

#Region "Private Methods"

    ''' <summary>
    ''' True when the type info began with CPARAMETERONLY. Initialise refuses a second
    ''' parameter-only window on the same DTM wrapper.
    ''' </summary>
    Private m_ParameterOnlyFlag As Boolean

    ''' <summary>
    ''' Removes the application entry keyed by the window id, which is the same key LoadControl
    ''' registered. It then detaches and frees the container, triggers the parameter variables,
    ''' notifies the host, and finally drops the references. The wrapper is fetched first because
    ''' m_Source is cleared at the end.
    ''' </summary>
    Friend Sub OnUnloadControl()
        Try
            TraceIn(Nothing, Nothing)
            Dim dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper
            dtmWrapper.RemoveApplication(CType(m_PWWindow, PWID.IPACTwareDescriptor).id)

            ' The child controls of a disposed form are left alone; only the bookkeeping and host
            ' notification below still run.
            If Not Me.IsDisposed Then
                If Not m_VBDtmUiContainer Is Nothing Then
                    ' The hosted control is detached, the container is removed from Controls, and
                    ' only then is its COM object released and the reference dropped.
                    m_VBDtmUiContainer.RemoveControl()
                    Me.Controls.Remove(m_VBDtmUiContainer)
                    ReleaseComDtm(m_VBDtmUiContainer)
                    m_VBDtmUiContainer = Nothing
                ElseIf Not m_DtmUiContainer Is Nothing Then
                    Me.Controls.Remove(m_DtmUiContainer)
                    m_DtmUiContainer.Dispose()
                    m_DtmUiContainer = Nothing
                End If
            End If

            dtmWrapper.TriggerParameterVariables(True, False, False)
            ' The host is told last, after the UI is gone; after this the instance holds no
            ' window, event sink or source.
            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Friend ReadOnly Property FuncId() As Long
        Get
            Return m_FuncId
        End Get
    End Property

    Friend ReadOnly Property PactwareWindow() As PWID.IPACTwareWindow
        Get
            Return m_PWWindow
        End Get
    End Property

    Friend ReadOnly Property ParameterOnly() As Boolean
        Get
            Return m_ParameterOnlyFlag
        End Get
    End Property

    ''' <summary>
    ''' On the ActiveX container, FIXED or SIZEABLE from the XML forces the state. Otherwise
    ''' defaultsizeable True makes it sizeable, and False lets the container decide. For example,
    ''' DETERMINE with defaultsizeable True calls SetSizeableState(True). The .NET container takes
    ''' the enum itself and returns the size to use.
    ''' </summary>
    Private Sub UpdateSizeableState(ByVal defaultsizeable As Boolean)
        Dim ctrl As System.Windows.Forms.Control
        Dim size As System.Drawing.Size
        If Not m_VBDtmUiContainer Is Nothing Then
            Select Case m_CtrlSizeable
                Case CONTROL_SIZEABLE.FIXED
                    m_VBDtmUiContainer.SetSizeableState(False)
                Case CONTROL_SIZEABLE.SIZEABLE
                    m_VBDtmUiContainer.SetSizeableState(True)
                Case Else
                    If defaultsizeable Then
                        m_VBDtmUiContainer.SetSizeableState(True)
                    Else
                        m_VBDtmUiContainer.UpdateSizeableState()
                    End If
            End Select
            ctrl = m_VBDtmUiContainer
            size = New System.Drawing.Size(ctrl.Width, ctrl.Height)
        Else
            size = m_DtmUiContainer.SetSizeableState(m_CtrlSizeable)
            ctrl = m_DtmUiContainer
        End If

        ' The parent's client area is resized rather than this control's, so the host frame fits
        ' the UI; the Fill docking set in OnLoad makes the container follow.
        Me.Parent.ClientSize = size
    End Sub

    ''' <summary>
    ''' LoadControl decides the outcome. On failure the window is marked for release and this
    ''' instance subscribes to window events, so IPACTwareWindowEvents_OnLoad unloads it. On success
    ''' the caption is set. The cursor is restored on both the normal and the exception path.
    ''' </summary>
    Private Sub CreateFdtControl()
        Dim oldcursor As System.Windows.Forms.Cursor = System.Windows.Forms.Cursor.Current

        Try

            TraceIn(Nothing, Nothing)

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            If Not LoadControl(m_Typ, m_TypInfo) Then

                m_bReleaseWindow = True
                m_PWWindow.AddEventSink(Me)
            Else
                SetLanguage()
                m_bReleaseWindow = False
            End If

            System.Windows.Forms.Cursor.Current = oldcursor

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            System.Windows.Forms.Cursor.Current = oldcursor
            ShowExeption(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Derives the window caption. For a StandardFunction the label comes from GetStdAppLabel,
    ''' using the applicationId of a CFDT_APPID child, or CFDT_PWPARAMETER in parameter-only mode.
    ''' Any other element uses its "label" information. If no element is found, the caption becomes
    ''' an empty string.
    ''' </summary>
    Private Sub SetLanguage()

        Dim oElem As System.Xml.XmlElement
        Dim oAttr As System.Xml.XmlAttribute
        Dim strLabel As String = ""
        Dim strTypeName As String
        Dim strFunctionId As String = ""
        Dim i As Integer

        strTypeName = TypeName(Me)

        m_Language.Update()

        Dim xml As New PWUtil4.clsXml

        xml.XmlStream = m_TypInfo
        oElem = xml.DocumentElement

        ' For an FDT root, oElem is reset to Nothing, so an empty FdtFunctionsXml or a missing
        ' match leaves the caption empty.
        If oElem.Name = "FDT" Then
            oElem = Nothing
            If (CType(m_Source, clsProjectNode)).DTMWrapper.FdtFunctionsXml <> "" Then
                xml.XmlStream = (CType(m_Source, clsProjectNode)).DTMWrapper.FdtFunctionsXml
                oElem = xml.GetFirstElement("//*[@functionId = """ + m_FuncId.ToString() + """]", Nothing)
            End If
        End If

        If Not oElem Is Nothing Then

            Select Case oElem.Name

                Case "StandardFunction"
                    'Need to recker the Standard FunctionId to resolve the Application-Id
                    If Not m_ParameterOnlyFlag Then
                        Dim objElem As System.Xml.XmlNode
                        objElem = oElem.FirstChild
                        ' Only direct children are scanned. The loop stops at the first
                        ' applicationId attribute; if none is found, strFunctionId stays "".
                        Do While Not objElem Is Nothing
                            If TypeOf (objElem) Is System.Xml.XmlElement Then
                                oElem = CType(objElem, System.Xml.XmlElement)
                                If oElem.Name = CFDT_APPID Then
                                    For i = 0 To oElem.Attributes.Count - 1
                                        oAttr = oElem.Attributes.Item(i)
                                        If oAttr.Name = "applicationId" Then
                                            strFunctionId = oAttr.Value
                                            Exit Do
                                        End If
                                    Next
                                End If
                            End If
                            objElem = objElem.NextSibling
                        Loop

                        strLabel = GetStdAppLabel(strFunctionId)
                    Else
                        strLabel = GetStdAppLabel(CFDT_PWPARAMETER)
                    End If
                Case Else
                    strLabel = xml.GetInformation("label", oElem, "")
            End Select

            ' Access-key markers are removed, so "&Parameter" becomes "Parameter".
            strLabel = Replace(strLabel, "&", "")
        End If

        m_PWWindow.Caption = strLabel

    End Sub

    ''' <summary>
    ''' Works in two phases: sizeability is taken from the root element name, then the UI kind is
    ''' chosen unless forceuiflag, set for an FDT-rooted type info, forces UITYPE_UI. Every non-UI
    ''' kind is executed here and returns False, so no window is created for it.
    ''' </summary>
    Private Function DetermineUi(ByVal forceuiflag As Boolean) As Boolean
        Dim retval As Boolean = False
        Dim oElem As System.Xml.XmlElement
        Dim oDtm As Jigfdt.Fdt100.IDtm
        Dim strMsg As String
        Dim bStartOK As Boolean
        Dim strFunkCall As String

        oElem = m_Xml.DocumentElement
        oDtm = CType(m_Source, clsProjectNode).DTMWrapper.FdtDtm
        strMsg = ""
        strFunkCall = GetFDTFunctionCall(m_FuncId)

        m_CtrlSizeable = CONTROL_SIZEABLE.UNKNOWN
        ' Function reads "resizable" and StandardFunction reads "resizableStandardFunction". After
        ' trimming, "1" gives SIZEABLE, "0" gives FIXED, and anything else leaves UNKNOWN; an FDT
        ' root gives DETERMINE. A value of " 1 " becomes SIZEABLE.
        Select Case oElem.Name
            Case "Function"
                Select Case m_Xml.GetInformation("resizable", Nothing, "").Trim()
                    Case "1"
                        m_CtrlSizeable = CONTROL_SIZEABLE.SIZEABLE
                    Case "0"
                        m_CtrlSizeable = CONTROL_SIZEABLE.FIXED
                End Select
            Case "StandardFunction"
                Select Case m_Xml.GetInformation("resizableStandardFunction", Nothing, "").Trim()
                    Case "1"
                        m_CtrlSizeable = CONTROL_SIZEABLE.SIZEABLE
                    Case "0"
                        m_CtrlSizeable = CONTROL_SIZEABLE.FIXED
                    Case Else
                        m_CtrlSizeable = CONTROL_SIZEABLE.UNKNOWN
                End Select
            Case "FDT"
                m_CtrlSizeable = CONTROL_SIZEABLE.DETERMINE
        End Select

        If forceuiflag = False Then
            m_UiTyp = UITYPE_NOTHING

            Select Case oElem.Name
                Case "Document"
                    m_UiTyp = UITYPE_MIME
                ' Starts as an application and is upgraded to a hosted UI when the DTM supplies a
                ' ProgId. An unset m_ClsName is Nothing, which VB compares equal to "", so it
                ' stays APP.
                Case "StandardFunction", "FDTFunctionCall"
                    m_UiTyp = UITYPE_APP
                    If TypeOf oDtm Is Jigfdt.Fdt100.IDtmActiveXInformation Then
                        m_ClsName = GetActiveXProgId(m_Source, oDtm, strFunkCall, "")
                    End If
                    If m_ClsName <> "" Then
                        m_UiTyp = UITYPE_UI
                    End If
                Case Else
                    ' Without "hasGUI" = "1", including when the entry is missing, the function is
                    ' invoked without any UI.
                    Select Case m_Xml.GetInformation("hasGUI", Nothing, "")
                        Case "1"
                            m_UiTyp = UITYPE_APP
                            If TypeOf oDtm Is Jigfdt.Fdt100.IDtmActiveXInformation Then
                                m_ClsName = GetActiveXProgId(m_Source, oDtm, strFunkCall, "")
                                If Not m_ClsName = "" Then
                                    m_UiTyp = UITYPE_UI
                                End If
                            End If
                        Case Else
                            m_UiTyp = UITYPE_FUNCTION
                    End Select
            End Select
        Else
            m_UiTyp = UITYPE_UI
        End If
        Select Case m_UiTyp
            Case UITYPE_MIME
                Dim strMimeType As String = ""
                ' A named program takes precedence, and the mime type is only read when no program
                ' is given.
                Dim strPath As String = m_Xml.GetInformation("path", Nothing, "")
                Dim strProgram As String = m_Xml.GetInformation("OpenWith/programName", Nothing, "")
                If strProgram = "" Then
                    strMimeType = m_Xml.GetInformation("MimeType/mime-type", Nothing, "")
                End If
                ShellUtil.Execute(strProgram, strMimeType, strPath)
                retval = False
            Case UITYPE_APP
                ' An application is started only when the DTM implements IDtmApplication. The new
                ' GUID is passed to the start call through RemoveBraces, but registered with
                ' AddApplication unmodified.
                If TypeOf oDtm Is Jigfdt.Fdt100.IDtmApplication Then
                    Dim guid As String = PWUtil4.clsGuid.GetGuid
                    bStartOK = StartApplication(m_Source, oDtm, RemoveBraces(guid), strFunkCall, m_Source.Caption, strMsg)
                    If bStartOK Then
                        Dim dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper
                        dtmWrapper.AddApplication(guid, False, Nothing)
                    End If
                End If
                If Not strMsg = "" Then
                    PWBOError.Add(m_Source, "Error in StartApplication!" & vbCrLf & "Error: " & strMsg)
                End If
                retval = False
            Case UITYPE_FUNCTION
                bStartOK = CType(m_Source, clsProjectNode).DoInvokeFunction(strFunkCall, strMsg)
                ' A failure without a message gets a synthetic one; FuncId 12 yields "Error
                ' InvokeFunctionRequest: 12", because Trim removes the leading space that Str
                ' adds.
                If bStartOK = False And strMsg = "" Then
                    strMsg = "Error InvokeFunctionRequest: " & Trim(Str(FuncId))
                End If
                If Not strMsg = "" Then
                    PWBOError.Add(m_Source, "Error in InvokeFunctionRequest!" & vbCrLf & "Error: " & strMsg)
                End If
                retval = False
            Case Else
                retval = True
        End Select
        Return retval
    End Function

    ''' <summary>
    ''' Acts only for UITYPE_UI. It resolves the ProgId if needed, loads it into whichever container
    ''' exists, and initialises it with the window id as application GUID. On success it registers
    ''' the application with this control and updates sizeability. Any error message forces False
    ''' and clears UiInitActive.
    ''' </summary>
    Private Function LoadControl(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim oDtm As Jigfdt.Fdt100.IDtm
        Dim retval As Boolean = False
        Dim strMsg As String = ""
        Dim objDTMGUI As Object = Nothing

        Dim dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper

        oDtm = dtmWrapper.FdtDtm

        Dim strFunkCall As String = GetFDTFunctionCall(m_FuncId)

        Select Case m_UiTyp
            Case UITYPE_UI
                If m_ClsName = "" Then
                    If TypeOf oDtm Is Jigfdt.Fdt100.IDtmActiveXInformation Then
                        m_ClsName = GetActiveXProgId(m_Source, oDtm, strFunkCall, strMsg)
                    End If
                End If
                If (m_ClsName <> "") Then
                    If Not m_VBDtmUiContainer Is Nothing Then
                        Dim dynObj As Object = Nothing
                        Try
                            dynObj = m_VBDtmUiContainer.SetControl(m_ClsName)
                            If dynObj Is Nothing Then
                                strMsg = m_VBDtmUiContainer.LastError
                            End If
                        Catch ex As System.Exception
                            strMsg = ex.Message
                        End Try
                        If Not dynObj Is Nothing Then
                            ' The container returns a wrapper whose Object member, read
                            ' late-bound, is the raw control handed to ActiveXControl_Init.
                            objDTMGUI = dynObj.Object
                        End If
                    Else
                        Try
                            objDTMGUI = m_DtmUiContainer.LoadControl(m_ClsName)
                            If objDTMGUI Is Nothing Then
                                strMsg = m_DtmUiContainer.LastError
                            End If
                        Catch ex As System.Exception
                            strMsg = ex.Message
                        End Try
                    End If
                    If objDTMGUI Is Nothing = False Then
                        Dim appGuid As String = CType(m_PWWindow, PWID.IPACTwareDescriptor).id
                        ' The window's descriptor id is the application key, and OnUnloadControl
                        ' removes the same key.
                        retval = ActiveXControl_Init(m_Source, (dtmWrapper.FdtDtm), objDTMGUI, RemoveBraces(appGuid), strFunkCall, strMsg)
                        If retval Then
                            dtmWrapper.AddApplication(appGuid, True, Me)
                            ' True when the catalogue's FDT version is at least
                            ' FDT_1_2_0_ADDENDUM; on the ActiveX container it only matters when
                            ' the XML left sizeability UNKNOWN or DETERMINE.
                            Dim newsizeable As Boolean = (CType(m_Source.CatalogueObject, clsCatalogueNode).FDTVersion >= FDT_VERSION.FDT_1_2_0_ADDENDUM)
                            ' Off the constructing thread, the resize is queued with BeginInvoke
                            ' and runs after LoadControl returns.
                            If mThread IsNot Threading.Thread.CurrentThread Then
                                Me.BeginInvoke(m_UpdateSizeableStateDelegate, newsizeable)
                            Else
                                Call Me.UpdateSizeableState(newsizeable)
                            End If
                        End If
                    End If
                End If
        End Select
        ' A message set anywhere, including by GetActiveXProgId, counts as failure even if
        ' ActiveXControl_Init returned True.
        If strMsg <> "" Then
            PWBOError.Add(m_Source, "Error loading control <" + m_ClsName + ">!" & vbCrLf & "Error: " & strMsg)
            retval = False
        End If
        ' On success UiInitActive stays True, as set in Initialise.
        If retval = False Then
            If Not dtmWrapper Is Nothing Then
                dtmWrapper.UiInitActive = False
            End If
        End If
        Return retval
    End Function

#End Region

#Region "Constructor / Destructor"

    ''' <summary>
    ''' Binds the delegates and records the constructing thread, which LoadControl uses for its
    ''' thread check.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_Language = New PWUtil4.clsControlLanguageHelper(MainLanguage, Me, Nothing)
        m_CreateFDTControlDelegate = AddressOf CreateFdtControl
        m_UpdateSizeableStateDelegate = AddressOf UpdateSizeableState
        mThread = Threading.Thread.CurrentThread
    End Sub

#End Region

#Region "IPACTWAREControl"

    ''' <summary>
    ''' Returns True only when a hosted UI must be shown. The source is delete-blocked first and
    ''' unblocked here on False; on True, OnLoad unblocks it. For PW_FRM_EDIT the type info is
    ''' replaced by the DTM's edit UI, and without a DTM wrapper the result is False.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
        Dim retval As Boolean = False
        Dim dtmWrapper As clsFdtDtm
        Dim appData As clsApplicationDataSet
        Dim oElem As System.Xml.XmlElement
        Dim hasFunctionNode As Boolean
        Dim i As Integer

        Try
            TraceIn(Nothing, Nothing)

            m_PWEvent = eventsink
            m_PWWindow = eventsink
            m_Source = srcobj

            CType(m_Source, clsProjectNode).SetDeleteBlocked()
            dtmWrapper = CType(m_Source, clsProjectNode).DTMWrapper
            m_PWWindow.Caption = ""

            If (typ = PWID.PACTwareEnumUserinterfaceType.PW_FRM_EDIT) AndAlso Not dtmWrapper Is Nothing Then
                typinfo = dtmWrapper.GetEditUi()
            End If

            ' CPARAMETERONLY & "<Function .../>" sets the flag and keeps "<Function .../>", since
            ' Mid starts right after the prefix.
            If Strings.Left(typinfo, CPARAMETERONLY.Length) = CPARAMETERONLY Then
                m_ParameterOnlyFlag = True
                typinfo = Mid(typinfo, CPARAMETERONLY.Length + 1)
            Else
                m_ParameterOnlyFlag = False
            End If

            m_Typ = typ
            m_TypInfo = typinfo

            If Not dtmWrapper Is Nothing Then

                retval = True
                dtmWrapper.UiInitActive = True

                m_Xml = New PWUtil4.clsXml()
                m_Xml.XmlStream = m_TypInfo

                oElem = m_Xml.DocumentElement

                ' For an FDT root the id is read from the first child element, and hasFunctionNode
                ' forces a hosted UI in DetermineUi. Val returns 0 for a missing or non-numeric
                ' id.
                If oElem.Name = "FDT" Then
                    oElem = m_Xml.GetFirstChildElement(oElem)
                    m_FuncId = Val(m_Xml.GetInformation("func:functionId", oElem, ""))
                    hasFunctionNode = True
                Else
                    m_FuncId = Val(m_Xml.GetInformation("functionId", Nothing, ""))
                    hasFunctionNode = False
                End If

                Dim acol As PWUtil4.clsCollection

                acol = dtmWrapper.ApplicationCol

                ' Walks the 1-based collection. When this is parameter-only and another
                ' parameter-only window exists, or when a window with the same FuncId exists, that
                ' window is shown and this initialisation returns False.
                For i = 1 To acol.Count

                    appData = CType(acol.Item(i, Nothing), clsApplicationDataSet)

                    If TypeOf (appData.Ctrl) Is ctrlParameter Then

                        If m_ParameterOnlyFlag AndAlso CType(appData.Ctrl, ctrlParameter).ParameterOnly Then
                            CType(appData.Ctrl, ctrlParameter).PactwareWindow.Show()
                            retval = False
                            Exit For
                        End If
                        If CType(appData.Ctrl, ctrlParameter).FuncId = m_FuncId Then
                            CType(appData.Ctrl, ctrlParameter).PactwareWindow.Show()
                            retval = False
                            Exit For
                        End If

                    End If
                Next

                If retval = True Then
                    retval = DetermineUi(hasFunctionNode)
                End If
                If retval = False Then
                    dtmWrapper.UiInitActive = False
                End If
            End If

            If retval = False Then
                CType(m_Source, clsProjectNode).ResetDeleteBlocked()
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
            retval = False
            ' Clears UiInitActive on an exception, matching the failure path above.
            If dtmWrapper IsNot Nothing Then dtmWrapper.UiInitActive = False
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' For an ActiveX DTM UI, the result of PrepareToRelease is returned, and OnUnloadControl runs
    ''' once it agreed. A .NET UI, no UI, or a window marked for release unloads immediately.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Dim retval As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            If m_bReleaseWindow = False Then

                Dim objDTMGUI As Object = Nothing
                Dim bIsActiveX As Boolean = False

                If Not m_VBDtmUiContainer Is Nothing Then
                    objDTMGUI = m_VBDtmUiContainer.DynControl
                ElseIf Not m_DtmUiContainer Is Nothing Then
                    objDTMGUI = m_DtmUiContainer.DtmUiControl
                End If

                If Not objDTMGUI Is Nothing Then
                    If TypeOf objDTMGUI Is Jigfdt.Fdt100.IDtmActiveXControl Then
                        bIsActiveX = True
                        retval = ActiveXControl_PrepareToRelease(m_Source, objDTMGUI, "")
                    End If
                End If

                ' A non-ActiveX or absent UI unloads without asking, while an ActiveX UI that
                ' refuses keeps the window by returning False.
                If bIsActiveX = False OrElse retval Then
                    OnUnloadControl()
                    retval = True
                End If
            Else
                OnUnloadControl()
                retval = True
            End If
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
            ' After an exception the unload is still allowed.
            retval = True
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Reads and writes the global MainLanguage. The setter then refreshes only this window's
    ''' caption.
    ''' </summary>
    Public Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn(Nothing, Nothing)
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing, Nothing, Nothing)
            Catch ex As System.Exception
                ShowExeption(ex, "")
            End Try
        End Set
    End Property

#End Region

#Region "IPACTWAREWIndowEvents"

    ''' <summary>
    ''' A window whose control failed to load closes itself as soon as it loads; UnloadValid then
    ''' agrees because m_bReleaseWindow is True.
    ''' </summary>
    Public Sub IPACTwareWindowEvents_OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        Try
            TraceIn(Nothing, Nothing)

            If m_bReleaseWindow Then
                m_PWWindow.Unload()
            End If

            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
        End Try
    End Sub

    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload

    End Sub

    ''' <summary>
    ''' Only a window marked for release accepts an unload through this event; an exception yields
    ''' False.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        Dim retval As Boolean = False
        Try
            TraceIn(Nothing, Nothing)
            retval = m_bReleaseWindow
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
        End Try
        Return retval
    End Function

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Any value other than exactly "NO", including a missing value that defaults to "YES", selects
    ''' the .NET container. MyBase.OnLoad runs even after an exception because it sits outside the
    ''' Try.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            Dim oCtrl As System.Windows.Forms.Control

            TraceIn(Nothing, Nothing)

            If CStr(PWUtil4.clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryPath & "\PWDO\", CCLASSID_PWDO_FDT, "DotNetUi", "YES")) <> "NO" Then
                m_DtmUiContainer = New ctrlDtmUiContainer
                oCtrl = m_DtmUiContainer
            Else
                m_VBDtmUiContainer = New AxPACTwareHelper.AxctrlControlContainer()
                oCtrl = m_VBDtmUiContainer
            End If
            Me.Controls.Add(oCtrl)
            With oCtrl
                .Top = 0
                .Left = 0
                .Dock = System.Windows.Forms.DockStyle.Fill
            End With
            ' The form starts at the container's size; UpdateSizeableState later sizes the parent.
            Me.ClientSize = New System.Drawing.Size(oCtrl.Width, oCtrl.Height)

            CreateFdtControl()

            ' Lifts the delete block that Initialise set, whether or not the control loaded.
            CType(m_Source, clsProjectNode).ResetDeleteBlocked()
            TraceOut(Nothing, Nothing, Nothing)
        Catch ex As System.Exception
            ShowExeption(ex, "")
        End Try
        MyBase.OnLoad(e)
    End Sub

#End Region

End Class
