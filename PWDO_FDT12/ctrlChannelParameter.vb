' Hosts the user interface of one FDT channel function inside a PACTware window.
' IPACTwareControl_Initialise resolves the channel and its project node, blocks deletion of the
' node and calls DetermineUi, which opens documents or invokes UI-less functions at once and
' reports whether a control must be hosted; if a window with the same function id is already open,
' that window is shown instead. OnLoad then creates the hosting container, and CreateFdtControl
' loads, initialises, registers and sizes the channel control. When loading fails,
' m_bReleaseWindow makes the window unload itself on its load event. IPACTwareControl_Unload asks
' the control to prepare for release before OnUnloadControl tears everything down.
Imports Jigfdt.Fdt100
Imports System.Threading
Imports PWID
Imports PWUtil4
Imports System.Windows.Forms
Imports PWUtil4.modString
Imports PWUtil4.clsStringUtil

Public Class ctrlChannelParameter
    Inherits ctrlPWBase
    Implements IPACTwareWindowEvents

    ''' <summary>
    ''' Kinds of function stored in m_UiTyp by DetermineUi; LoadControl acts only on UITYPE_UI.
    ''' </summary>
    Private Const UITYPE_NOTHING As Integer = 0
    Private Const UITYPE_MIME As Integer = 1
    Private Const UITYPE_UI As Integer = 2
    Private Const UITYPE_FUNCTION As Integer = 4

    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Source As IPACTwareProjectNode
    ''' <summary>
    ''' OnLoad creates only one of the two containers and leaves the other Nothing; every branch
    ''' tests m_VBDtmUiContainer first and otherwise uses m_DtmUiContainer.
    ''' </summary>
    Private m_VBDtmUiContainer As AxPACTwareHelper.AxctrlControlContainer = Nothing
    Private m_DtmUiContainer As ctrlDtmUiContainer = Nothing
    Private m_Xml As clsXml

    Private m_UiTyp As Integer
    Private m_ClsName As String
    Private m_FuncId As Long
    ''' <summary>
    ''' True when the control could not be loaded; the window then unloads itself in
    ''' IPACTwareWindowEvents_OnLoad, UnloadValid returns True and IPACTwareControl_Unload skips
    ''' PrepareToRelease.
    ''' </summary>
    Private m_bReleaseWindow As Boolean
    Private m_Typ As PACTwareEnumUserinterfaceType
    Private m_TypInfo As String
    Private m_Language As clsControlLanguageHelper
    ''' <summary>
    ''' Thread that constructed the control; LoadControl compares it with the current thread to
    ''' decide whether sizing must be posted through BeginInvoke.
    ''' </summary>
    Private m_Thread As Thread

    Private m_CreateFDTControlDelegate As CreateFDTControlDelegate
    Public Delegate Sub CreateFDTControlDelegate()
    Private m_UpdateSizeableStateDelegate As UpdateSizeableStateDelegate
    Public Delegate Sub UpdateSizeableStateDelegate(ByVal defaultsizeable As Boolean)
    ''' <summary>
    ''' Read by UpdateSizeableState; while UNKNOWN, the ActiveX container's sizing follows the
    ''' defaultsizeable argument.
    ''' </summary>
    Private m_CtrlSizeable As CONTROL_SIZEABLE = CONTROL_SIZEABLE.UNKNOWN
    Private m_Channel As String

    ''' <summary>
    ''' Channel resolved in DetermineUi and handed to the ProgId lookup and to the control's Init
    ''' call.
    ''' </summary>
    Private m_FdtCh As IFdtChannel

    ''' <summary>
    ''' Reverses LoadControl: the application is removed from the DTM wrapper under the same window
    ''' id that AddApplication used, the container is detached and released unless the control is
    ''' already disposed, and the window, event sink and source references are cleared last.
    ''' </summary>
    Friend Sub OnUnloadControl()
        Try
            TraceIn()
            With CType(m_Source, clsProjectNode).DTMWrapper
                .RemoveApplication(CType(m_PWWindow, IPACTwareDescriptor).id)

                If Not MyBase.IsDisposed Then
                    If m_VBDtmUiContainer IsNot Nothing Then
                        m_VBDtmUiContainer.RemoveControl()
                        Me.Controls.Remove(m_VBDtmUiContainer)
                        ReleaseComDtm(m_VBDtmUiContainer)
                        m_VBDtmUiContainer = Nothing
                    ElseIf m_DtmUiContainer IsNot Nothing Then
                        Me.Controls.Remove(m_DtmUiContainer)
                        m_DtmUiContainer.Dispose()
                        m_DtmUiContainer = Nothing
                    End If
                End If

                .TriggerParameterVariables(True, False, False)
            End With

            ' The event sink is notified before the references are cleared, so later calls on this
            ' control no longer reach the window or the project node.
            m_PWEvent.OnUnload()
            m_PWEvent = Nothing
            m_PWWindow = Nothing
            m_Source = Nothing
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try
    End Sub
    Friend ReadOnly Property FuncId() As Long 'FDT12
        Get
            Return Me.m_FuncId
        End Get
    End Property
    Friend ReadOnly Property TypInfo() As String
        Get
            Return m_TypInfo
        End Get
    End Property
    Friend ReadOnly Property PactwareWindow() As IPACTwareWindow
        Get
            Return m_PWWindow
        End Get
    End Property
    ''' <summary>
    ''' Applies the sizing rule and copies the container's size to the parent's client area. For the
    ''' ActiveX container FIXED and SIZEABLE force the state; otherwise defaultsizeable True makes
    ''' it sizeable and False lets the container decide. The .NET container returns the resulting
    ''' size itself.
    ''' </summary>
    Private Sub UpdateSizeableState(ByVal defaultsizeable As Boolean)
        Dim ctrl As Control
        Dim size As Size
        If m_VBDtmUiContainer IsNot Nothing Then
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
            With m_VBDtmUiContainer
                size = New Size(.Width, .Height)
            End With
            ctrl = m_VBDtmUiContainer
        Else
            size = m_DtmUiContainer.SetSizeableState(m_CtrlSizeable)
            ctrl = m_DtmUiContainer
        End If

        MyBase.Parent.ClientSize = size
    End Sub
    ''' <summary>
    ''' Loads the control while showing a wait cursor, restored on both success and exception. On
    ''' failure the window gets this control as event sink so that its load event can close it.
    ''' </summary>
    Private Sub CreateFdtControl()
        Dim cur As Cursor = Cursor.Current

        Try
            TraceIn()
            Cursor.Current = Cursors.WaitCursor
            ' Control laden
            If LoadControl(m_Typ, m_TypInfo) = False Then
                m_bReleaseWindow = True
                m_PWWindow.AddEventSink(Me)
            Else
                SetLanguage()
                m_bReleaseWindow = False
            End If
            Cursor.Current = cur
            TraceOut()
        Catch ex As Exception
            Cursor.Current = cur
            ShowExeption(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the window caption from m_TypInfo and the current language.
    ''' </summary>
    Private Sub SetLanguage()
        Dim rootnode As System.Xml.XmlElement
        Dim attr As System.Xml.XmlAttribute
        Dim caption As String
        Dim x As Integer
        Dim typname As String
        Dim node As Xml.XmlNode
        Dim id As String = ""

        typname = TypeName(Me)

        m_Language.Update()
        Dim xml As New clsXml()
        xml.XmlStream = m_TypInfo
        rootnode = xml.DocumentElement
        Dim Name As String = rootnode.Name
        ' For a "StandardFunction" root the caption comes from GetStdAppLabel, keyed by the
        ' applicationId attribute of the first child element named CFDT_APPID; Exit Do leaves both
        ' loops at the first match, and with no match id stays empty. Any other root uses its
        ' "label" information.
        If Name = "StandardFunction" Then 'FDT12
            node = rootnode.FirstChild
            Do Until node Is Nothing
                If TypeOf node Is System.Xml.XmlElement Then
                    rootnode = CType(node, System.Xml.XmlElement)
                    If rootnode.Name = CFDT_APPID Then
                        For x = 0 To rootnode.Attributes.Count - 1
                            attr = rootnode.Attributes(x)
                            If attr.Name = "applicationId" Then
                                id = attr.Value
                                Exit Do
                            End If
                        Next
                    End If
                End If
                node = node.NextSibling
            Loop
            caption = GetStdAppLabel(id)
        Else
            caption = xml.GetInformation("label", rootnode, "")
        End If

        ' All ampersands are removed, so "&Online" becomes "Online".
        caption = Replace(caption, "&", "")
        m_PWWindow.Caption = caption
    End Sub
    ''' <summary>
    ''' Loads the channel control by ProgId into whichever container exists, initialises it with the
    ''' window id and channel, registers it with the DTM wrapper and triggers sizing. Returns True
    ''' only if initialisation succeeded and no error text was collected.
    ''' </summary>
    Private Function LoadControl(ByVal typ As PACTwareEnumUserinterfaceType _
                                 , ByVal typinfo As String) As Boolean
        Dim ctrl As Object
        Dim errtxt As String = ""
        Dim addon As String
        Dim bControlInit As Boolean
        Dim dtm As IDtm

        LoadControl = False
        Dim res As Object = Nothing
        Dim dtmwrapper As clsFdtDtm = CType(m_Source, clsProjectNode).DTMWrapper


        dtm = dtmwrapper.FdtDtm

        addon = GetFDTFunctionCall(m_FuncId)
        ' Only UITYPE_UI loads a control. For the other types bControlInit stays False, so
        ' LoadControl returns False.
        Select Case m_UiTyp
            Case UITYPE_FUNCTION
            Case UITYPE_MIME
            Case UITYPE_UI
                ' m_ClsName is never assigned before this, and VB treats its Nothing as equal to
                ' "", so the ProgId comes from the channel when the channel offers ActiveX
                ' information.
                If m_ClsName = "" AndAlso TypeOf m_FdtCh Is IFdtChannelActiveXInformation Then
                    m_ClsName = modFdtCall.GetChannelActiveXProgId(m_Source, m_FdtCh, addon, "")
                End If
                If m_ClsName <> "" Then
                    If m_VBDtmUiContainer IsNot Nothing Then
                        ctrl = Nothing
                        Try
                            ctrl = m_VBDtmUiContainer.SetControl(m_ClsName)
                            If ctrl Is Nothing Then
                                errtxt = m_VBDtmUiContainer.LastError
                            End If
                        Catch ex As System.Exception
                            errtxt = ex.Message
                        End Try

                        If ctrl IsNot Nothing Then
                            ' SetControl returns a late-bound wrapper; its Object property yields
                            ' the hosted control that the Init calls need.
                            res = ctrl.Object
                        End If
                    Else
                        Try
                            res = m_DtmUiContainer.LoadControl(m_ClsName)
                            If res Is Nothing Then
                                errtxt = m_DtmUiContainer.LastError
                            End If
                        Catch ex As System.Exception
                            errtxt = ex.Message
                        End Try
                    End If
                    If res IsNot Nothing Then
                        'FDT12
                        Dim appid As String = CType(m_PWWindow, IPACTwareDescriptor).id
                        ' Controls with IFdtChannelActiveXControl2 use Init2, which also receives
                        ' the function-call add-on. All others go through Init.
                        If TypeOf res Is IFdtChannelActiveXControl2 Then
                            bControlInit = modFdtCall.IFdtChannelActiveXControl2_Init2(m_Source, res, RemoveBraces(appid), addon, m_FdtCh, errtxt)
                        Else
                            bControlInit = modFdtCall.IFdtChannelActiveXControl_Init(m_Source, res, RemoveBraces(appid), m_FdtCh, errtxt)
                        End If

                        ' Registration lets OnUnloadControl remove the application again and lets
                        ' IPACTwareControl_Initialise find this window by FuncId.
                        If bControlInit Then dtmwrapper.AddApplication(appid, True, Me)
                        If bControlInit Then
                            ' FDT 1.2.0 or later counts as sizeable by default; older versions
                            ' leave the decision to the container.
                            Dim bSizeable As Boolean = CType(m_Source.CatalogueObject, clsCatalogueNode).FDTVersion >= FDT_VERSION.FDT_1_2_0
                            ' When loading runs off the creating thread, sizing is posted
                            ' asynchronously to the control's thread rather than touching the
                            ' window here.
                            If m_Thread IsNot Thread.CurrentThread Then
                                Me.BeginInvoke(m_UpdateSizeableStateDelegate, New Object() {bSizeable})
                            Else
                                UpdateSizeableState(bSizeable)
                            End If
                        End If
                    End If
                End If
        End Select
        ' Any collected error text, including text from an Init call that returned True, is
        ' reported against the node and forces failure.
        If errtxt <> "" Then
            PWBOError.Add(m_Source, "Error loading control <" & m_ClsName & ">!" + vbCrLf + "Error: " & errtxt)
            bControlInit = False
        End If

        ' A failed load clears the wrapper's UiInitActive flag that IPACTwareControl_Initialise
        ' set.
        If Not bControlInit Then
            If dtmwrapper IsNot Nothing Then
                dtmwrapper.UiInitActive = False
            End If
        End If
        Return bControlInit
    End Function
    ''' <summary>
    ''' Reads the function description (m_TypInfo) for the channel m_Channel: a document opens at once,
    ''' a function without a user interface is invoked; True only for a user interface to host.
    ''' </summary>
    Private Function DetermineUi() As Boolean
        Dim dtmwrapper As clsFdtDtm = CType(m_Source, clsProjectNode).DTMWrapper
        Dim oElem As System.Xml.XmlElement
        Dim strMsg As String = ""

        ' The channel is looked up before the empty check, so m_FdtCh is set even when no type
        ' info is given.
        m_FdtCh = clsFdtDtm.GetChannel(m_Source, dtmwrapper.FdtDtm, m_Channel)
        If m_TypInfo = "" Then Return False
        m_Xml = New clsXml
        m_Xml.XmlStream = m_TypInfo
        oElem = m_Xml.DocumentElement
        If oElem Is Nothing Or m_FdtCh Is Nothing Then Return False
        ' An "FDT" root wraps the function element: its first child becomes oElem and supplies
        ' "func:functionId". Otherwise "functionId" is read without a context node. Val stops at
        ' the first non-numeric character, so "12abc" gives 12 and text without digits gives 0.
        If oElem.Name = "FDT" Then
            oElem = m_Xml.GetFirstChildElement(oElem)
            m_FuncId = CLng(Val(m_Xml.GetInformation("func:functionId", oElem, "")))
        Else
            m_FuncId = CLng(Val(m_Xml.GetInformation("functionId", Nothing, "")))
        End If

        If oElem.Name = "Document" Then
            m_UiTyp = UITYPE_MIME
            ShellUtil.Execute(m_Xml.GetInformation("OpenWith/programName", oElem, ""), m_Xml.GetInformation("MimeType/mime-type", oElem, ""), m_Xml.GetInformation("path", oElem, ""))
        ElseIf oElem.Name = "StandardFunction" Or oElem.Name = "FDTFunctionCall" Or m_Xml.GetInformation("hasGUI", oElem, "") = "1" Then
            m_UiTyp = UITYPE_UI
        Else
            m_UiTyp = UITYPE_FUNCTION
            ' A failed call without a message still gets one naming the function id, for example
            ' "Error InvokeFunctionRequest: 7"; a message is reported even if the call succeeded.
            If Not CType(m_Source, clsProjectNode).DoInvokeFunction(GetFDTFunctionCall(m_FuncId), strMsg) And strMsg = "" Then strMsg = "Error InvokeFunctionRequest: " & m_FuncId
            If strMsg <> "" Then PWBOError.Add(m_Source, "Error in InvokeFunctionRequest!" & vbCrLf & "Error: " & strMsg)
        End If
        Return m_UiTyp = UITYPE_UI
    End Function

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        'Alle Initialisierungen nach dem InitializeComponent()-Aufruf hinzufügen.
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)
        ' Delegates are created once so LoadControl can pass UpdateSizeableState to BeginInvoke.
        m_CreateFDTControlDelegate = AddressOf CreateFdtControl
        m_UpdateSizeableStateDelegate = AddressOf Me.UpdateSizeableState
        m_Thread = Thread.CurrentThread
    End Sub

#Region "Control interface"
    ''' <summary>
    ''' Returns True only when this control should load a window. The source node stays
    ''' delete-blocked until OnLoad finishes or until it is known that no window will load.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As IPACTwareControlEvents, _
                                                          ByVal srcobj As IPACTwareDescriptor, _
                                                          ByVal typ As PWID.PACTwareEnumUserinterfaceType, _
                                                          ByVal typinfo As String) As Boolean

        Dim bUiInit As Boolean
        Dim appds As clsApplicationDataSet
        Dim aidx As Integer
        Dim dtmwrapper As clsFdtDtm
        Dim appcol As clsCollection

        Try
            TraceIn()
            m_PWEvent = eventsink
            m_PWWindow = CType(eventsink, IPACTwareWindow)
            m_Source = CType(srcobj, IPACTwareProjectNode)
            m_PWWindow.Caption = ""


            ' User-defined windows take their type info from the DTM wrapper's edit UI instead of
            ' the argument.
            If typ = PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED Then
                typinfo = CType(m_Source, clsProjectNode).DTMWrapper.GetEditUi()
            End If

            m_Typ = typ
            m_TypInfo = typinfo

            ' Teile den Typinfoparameter auf.
            ' Hinweis: Einzelne Teile sind durch `##||##´ von einander zu trennen
            If TypeOf m_Source Is clsProjectNode Then
                ' For a project-node source, NextString with the "##||##" separator supplies the
                ' channel name from the type info.
                m_Channel = NextString(m_TypInfo, "##||##", "", False)
            Else
                ' A source that is not a project node is taken as the channel node itself. Its
                ' caption names the channel, and its first parent becomes the source. An item of its
                ' own menu leads with the channel name and "##||##", which is split off.
                m_Channel = m_Source.Caption
                If InStr(m_TypInfo, "##||##") > 0 Then NextString(m_TypInfo, "##||##", "", False)
                m_Source = m_Source.Parents.Item(1)
            End If

            ' Blocks deletion of the node while the UI is being built; ResetDeleteBlocked follows
            ' below when no window loads, or in OnLoad.
            CType(m_Source, clsProjectNode).SetDeleteBlocked()
            dtmwrapper = CType(m_Source, clsProjectNode).DTMWrapper
            If dtmwrapper IsNot Nothing Then
                bUiInit = True
                dtmwrapper.UiInitActive = True

                If bUiInit Then
                    ' bUiInit is always True here, so DetermineUi runs whenever a DTM wrapper
                    ' exists.
                    bUiInit = DetermineUi()
                End If
                appcol = dtmwrapper.ApplicationCol
                ' ApplicationCol is 1-based. This control is not registered yet, so a match is
                ' always another window with the same function id; it is shown and this one is
                ' refused.
                For aidx = 1 To appcol.Count
                    appds = CType(appcol.Item(aidx, Nothing), clsApplicationDataSet)
                    If TypeOf appds.Ctrl Is ctrlChannelParameter Then
                        If CType(appds.Ctrl, ctrlChannelParameter).FuncId = m_FuncId Then
                            CType(appds.Ctrl, ctrlChannelParameter).Show()
                            bUiInit = False
                            Exit For
                        End If
                    End If
                Next
                ' UiInitActive is cleared when no window will load, as LoadControl does on
                ' failure.
                If Not bUiInit Then
                    dtmwrapper.UiInitActive = False
                End If
            End If

            If Not bUiInit Then
                CType(m_Source, clsProjectNode).ResetDeleteBlocked()
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return bUiInit
    End Function
    ''' <summary>
    ''' Returns False only when the hosted control refuses PrepareToRelease; then nothing is torn
    ''' down and the window stays open. An exception still returns True so the window can close.
    ''' </summary>
    Public Overrides Function IPACTwareControl_Unload() As Boolean
        Dim bRes As Boolean = False

        Try
            TraceIn()
            If Not m_bReleaseWindow Then
                Dim ctrl As Object = Nothing
                Dim ret As Boolean
                ret = False
                If m_VBDtmUiContainer IsNot Nothing Then
                    ctrl = m_VBDtmUiContainer.DynControl
                ElseIf m_DtmUiContainer IsNot Nothing Then
                    ctrl = m_DtmUiContainer.DtmUiControl
                End If
                ' A loaded channel control that implements IFdtChannelActiveXControl is asked to
                ' prepare for release, and that result is returned. OnUnloadControl runs once it
                ' agreed.
                If ctrl IsNot Nothing AndAlso TypeOf ctrl Is IFdtChannelActiveXControl Then
                    ret = True
                    bRes = modFdtCall.IFdtChannelActiveXControl_PrepareToRelease(m_Source, ctrl, "")
                End If
                ' Teardown runs when no IFdtChannelActiveXControl is hosted (ret False) or when it
                ' agreed to release.
                If Not ret OrElse bRes Then
                    OnUnloadControl()
                    bRes = True
                End If
            Else
                OnUnloadControl()
                bRes = True
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
            bRes = True
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Setting the language changes the global language and then rebuilds the caption for it.
    ''' </summary>
    Public Overloads Overrides Property IPACTwareControl_Language() As Integer
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()

                MainLanguage.SetLanguageLcid(Value, False)

                SetLanguage()
                TraceOut()
            Catch ex As System.Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property

#End Region

#Region "Window interface"
    'Ereignis wird erzeugt und aufgerufen, wenn das Fenster aufgerufen 
    'wird
    Public Sub IPACTwareWindowEvents_OnLoad(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnLoad
        Try
            TraceIn()
            ' Runs only for a failed load, after CreateFdtControl registered this control as event
            ' sink; the window closes itself once it has loaded.
            If m_bReleaseWindow Then
                m_PWWindow.Unload()
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnUnload(ByVal wnd As IPACTwareWindow) Implements IPACTwareWindowEvents.OnUnload
        'Ereignis wird erzeugt, wenn das Fenster geschlossen wird  

    End Sub
    ''' <summary>
    ''' True only after a failed load; a loaded control is released through IPACTwareControl_Unload
    ''' instead.
    ''' </summary>
    Public Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean Implements IPACTwareWindowEvents.UnloadValid
        Dim bRes As Boolean = False

        Try
            TraceIn()
            bRes = m_bReleaseWindow
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return bRes
    End Function
#End Region

    ''' <summary>
    ''' Chooses the container from the "DotNetUi" registry value under the PWDO key: "YES", the
    ''' default when the value is missing, selects the .NET container, and any other value selects
    ''' the ActiveX container.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim ctrl As Windows.Forms.Control

        Try
            TraceIn()
            If CStr(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, PACTware.LocalMachineRegistryPath & "\PWDO\", _
                                               CCLASSID_PWDO_FDT, _
                                               "DotNetUi", _
                                               "YES")) = "YES" Then
                m_DtmUiContainer = New ctrlDtmUiContainer
                ctrl = m_DtmUiContainer
            Else
                m_VBDtmUiContainer = New AxPACTwareHelper.AxctrlControlContainer
                ctrl = m_VBDtmUiContainer
            End If
            Me.Controls.Add(ctrl)
            With ctrl
                .Top = 0
                .Left = 0
                .Dock = DockStyle.Fill
            End With

            ' The client area first takes the container's own size; UpdateSizeableState may resize
            ' the parent after the control loads.
            Me.ClientSize = New Size(ctrl.Width, ctrl.Height)

            CreateFdtControl()
            ' Deletion is unblocked after loading whether or not the control loaded.
            CType(m_Source, clsProjectNode).ResetDeleteBlocked()
            TraceOut()
        Catch ex As System.Exception
            ShowExeption(ex)
        End Try

        ' Called outside the Try, so the base load handling runs even when creating the control
        ' threw.
        MyBase.OnLoad(e)
    End Sub
End Class
