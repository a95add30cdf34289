' Listens to the kernel's error handler and, for each newly added error, opens a modal
' user-defined window carrying a marker and the error id. It skips errors whose source is on an
' ignore list, and all errors while dialogs are switched off by program parameters. Initialise
' must run first: it builds the language object and a hidden helper form on the calling thread,
' then registers the add-in as an event sink for errors and, where supported, program parameters.
' OnAdd compares the current thread with the one captured in Initialise and either shows the
' window directly or marshals it through the helper form. Unload removes the sinks before disposal
' closes the helper form and drops references.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Windows.Forms

Imports PWID
Imports PWUtil4
Public Class clsAddin
    Inherits clsPWBase
    'IMPLEMENTS
    Implements IPACTwareAddinKernel
    Implements IPACTwareControlInformation
    Implements IPACTwareErrorhandlerEvents
    Implements IPACTwareProgramParameterEvents
    'PRIVATE
    Private m_IgnoreSourceCol As New clsCollection
    Private m_PWUiKernel As IPACTwareUIKernel
    Private m_PACTware As clsPACTware

    ''' <summary>
    ''' Only a disposing call closes the helper form; if closing throws, result stays False.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim result As Boolean = False

        If disposing Then
            Try
                If Not m_FrmGuiThreadAction Is Nothing Then
                    m_FrmGuiThreadAction.Close()
                    m_FrmGuiThreadAction.Dispose()
                End If

                result = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            result = True
        End If

        ' References are cleared only when cleanup succeeded, so a failed close leaves the helper
        ' form still referenced.
        If result Then
            m_MainLanguage = Nothing
            m_PACTware = Nothing

            m_PWUiKernel = Nothing
            PWBOError = Nothing
            PWBOLog = Nothing
            m_IgnoreSourceCol = Nothing
            m_FrmGuiThreadAction = Nothing
        End If
        Return result
    End Function

    Private Delegate Sub ShowErrorMessageDelegate(ByVal id As String)

    ''' <summary>
    ''' The typinfo is the marker, a "|" and the error id, e.g. "####ERRORMESSAGE####|42";
    ''' GetUserInterfaceProgId matches the marker part to pick ctrlErrorMsg.
    ''' </summary>
    Private Sub ShowErrorMessage(ByVal id As String)
        Try
            TraceIn()
            If IsDisposed = False Then
                m_PWUiKernel.ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "####ERRORMESSAGE####|" & id)
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Thread that ran Initialise; OnAdd compares against it to decide whether the call must be
    ''' marshalled.
    ''' </summary>
    Private m_Thread As Threading.Thread
    Private m_FrmGuiThreadAction As frmGuiThreadAction
    
    ''' <summary>
    ''' Both wrappers need the helper form created in Initialise; called earlier they fail on a null
    ''' reference.
    ''' </summary>
    Friend Function GuiThreadBeginInvoke(ByVal dlgt As [Delegate], Optional ByVal args As Object() = Nothing) As IAsyncResult
        Return m_FrmGuiThreadAction.GuiThreadBeginInvoke(dlgt, args)
    End Function
    Friend Function GuiThreadInvoke(ByVal dlgt As [Delegate], Optional ByVal args As Object() = Nothing) As Object
        Return m_FrmGuiThreadAction.GuiThreadInvoke(dlgt, args)
    End Function

    Private m_MainLanguage As clsLanguage
    Friend ReadOnly Property MainLanguage() As clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property
    ''' <summary>
    ''' Any failure of Add, such as a key already present, is swallowed, so registering the same
    ''' source twice is harmless.
    ''' </summary>
    Friend Sub AddIgnoreSource(ByVal value As String)
        Try
            m_IgnoreSourceCol.Add(value, value)
        Catch
        End Try
    End Sub
    Private Sub SetLanguage()
        Dim nam As String

        nam = TypeName(Me)

        ' Runs after every language change, so the name returned by IPACTwareInfomation_Name
        ' follows the selected language.
        m_NameStr = m_MainLanguage.GetString(nam, nam, "Fehlermeldungs-Dialog")
    End Sub

    'PROPERTIES
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return m_NameStr
        End Get
    End Property
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Dim returnvalue As String = ""
        Dim marker As String
        Try
            TraceIn()
            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED
                    marker = typinfo
                    marker = clsStringUtil.NextString(marker, "|")
                    ' Only the ERRORMESSAGE marker yields a control; any other user-defined
                    ' typinfo, or an unmatched typ, returns the empty string.
                    Select Case marker
                        Case "####ERRORMESSAGE####"
                            returnvalue = "ctrlErrorMsg"
                    End Select
                Case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    returnvalue = "ctrlAbout"
            End Select
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return returnvalue
    End Function
    ''' <summary>
    ''' Starts as True so errors are shown until a parameter stream turns the dialog off.
    ''' </summary>
    Private m_ShowErrorsFlag As Boolean = True

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}"
        End Get
    End Property
    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWADDIN
        End Get
    End Property
    Private m_NameStr As String

    Public Function GetMenu(ByVal typ As PWID.PACTwareEnumMenuTyp, ByVal node As PWID.IPACTwareProjectNode) As PWID.IPACTwareMenu Implements IPACTwareAddinKernel.GetMenu
        Return Nothing
    End Function

    'METHODS
    Public Function Initialise(ByVal kernel As IPACTwareUIKernel) As Boolean Implements IPACTwareAddinKernel.Initialise
        Dim result As Boolean = False
        Try
            TraceIn()
            m_PACTware = New clsPACTware
            ' The language object must exist before the next line, because the Language setter
            ' calls into it.
            m_MainLanguage = New clsLanguage(m_PACTware, "PWERRLNG", "PWHLPGER.CHM", "GER", "Deutsch", &H407)
            ' Copies the host's language through the interface property, whose setter also runs
            ' SetLanguage.
            CType(Me, IPACTwareAddinKernel).Language() = kernel.Language()
            m_FrmGuiThreadAction = New frmGuiThreadAction()
            ' Showing and then hiding creates the form's window handle on this thread, so later
            ' invokes can marshal calls to it.
            m_FrmGuiThreadAction.Show()
            m_FrmGuiThreadAction.Visible = False
            m_Thread = Threading.Thread.CurrentThread

            m_PWUiKernel = kernel
            PWBOError = m_PWUiKernel.PACTwareKernel
            PWBOLog = m_PWUiKernel.PACTwareKernel
            ' From here on OnAdd can be raised, so every field it reads has to be set before this
            ' line.
            PWBOError.AddEventSink(Me)

            If TypeOf m_PWUiKernel Is IPACTwareProgramParameter Then
                CType(m_PWUiKernel, IPACTwareProgramParameter).AddEventSink(Me)
            End If
            SetLanguage()
            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Public Function Unload() As Boolean Implements IPACTwareAddinKernel.Unload
        Dim result As Boolean = False
        Try
            TraceIn()
            If TypeOf m_PWUiKernel Is IPACTwareProgramParameter Then
                CType(m_PWUiKernel, IPACTwareProgramParameter).RemoveEventSink(Me)
            End If
            ' The sinks are removed before disposal so no further events reach a disposed object.
            PWBOError.RemoveEventSink(Me)
            MyBase.Dispose()
            result = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Public Property Language() As Integer Implements IPACTwareAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
        Set(ByVal value As Integer)
            m_MainLanguage.SetLanguageLcid(value)
            SetLanguage()
        End Set
    End Property
    ''' <summary>
    ''' StartApplication and TerminateApplication only trace and return "" and False respectively.
    ''' </summary>
    Public Function StartApplication(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareAddinKernel.StartApplication
        Dim result As String = ""
        Try
            TraceIn()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Public Function TerminateApplication(ByVal refid As String) As Boolean Implements IPACTwareAddinKernel.TerminateApplication
        Dim result As Boolean = False
        Try
            TraceIn()
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return result
    End Function

    Public ReadOnly Property Typ() As PWID.PACTwareEnumAddinTyp Implements IPACTwareAddinKernel.Typ
        Get
            Return PWID.PACTwareEnumAddinTyp.ID_ADDIN_GENERAL
        End Get
    End Property

    'EVENT HANDLERS
    Public Sub OnAcknowledge() Implements IPACTwareErrorhandlerEvents.OnAcknowledge
    End Sub
    Public Sub OnAdd(ByVal id As String) Implements IPACTwareErrorhandlerEvents.OnAdd
        Try
            TraceIn()
            If IsDisposed = False Then
                Dim err As PWID.IPACTwareErrorDescriptor
                Dim source As String
                Dim ignore As String
                err = PWBOError.ErrorItem(id)
                If Not err Is Nothing Then
                    ignore = ""

                    ' A registered source blanks source and skips the dialog; an error without a
                    ' source becomes "UNKNOWN" and is still shown.
                    If Not err.Source Is Nothing Then
                        source = err.Source.id
                        ignore = CStr(m_IgnoreSourceCol.Item(err.Source.id, ""))

                        If ignore <> "" Then
                            source = ""
                        End If
                    Else
                        source = "UNKNOWN"
                    End If

                    If source <> "" Then
                        ' A False flag from OnSetParameter suppresses the dialog even for sources
                        ' that are not ignored.
                        If m_ShowErrorsFlag = False Then
                            source = ""
                        End If


                        If source <> "" Then
                            ' On the Initialise thread the window opens directly; otherwise it is
                            ' queued with BeginInvoke, so the raising thread does not wait for the
                            ' modal window.
                            If m_Thread Is Threading.Thread.CurrentThread Then
                                ShowErrorMessage(id)
                            Else
                                GuiThreadBeginInvoke(New ShowErrorMessageDelegate(AddressOf ShowErrorMessage), New Object() {id})
                            End If
                        End If
                    End If
                End If
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnClear() Implements IPACTwareErrorhandlerEvents.OnClear
    End Sub


    Public Sub OnSetParameter(ByVal xmlstream As String) Implements IPACTwareProgramParameterEvents.OnSetParameter
        Try
            TraceIn()
            Dim cXML As New clsXml
            cXML.XmlStream = xmlstream
            Dim strval As String
            ' Reads the device-error dialog switch from the parameter XML.
            strval = cXML.GetInformation("x:PACTware/x:Parameters/x:ShowDialogOnDeviceError/showDialogOnDeviceError")

            ' Val returns 0 for non-numeric text, so "0" or "abc" disable the dialog and "1"
            ' enables it; an empty result restores the default True.
            If strval <> "" Then
                m_ShowErrorsFlag = Not (Val(strval) = 0)
            Else
                m_ShowErrorsFlag = True
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts every parameter stream without inspecting it.
    ''' </summary>
    Public Function SetParameterValid(ByVal xmlstream As String) As Boolean Implements IPACTwareProgramParameterEvents.SetParameterValid
        Return True
    End Function
End Class
