' Lets the user choose a role, enter its password and set two extra flags, then stores the role
' and flags. Initialise must run before the control loads. It keeps the host event sink, window
' and source object, and it fills the role captions through SetLanguage, which OnLoad later needs.
' OnLoad restores the flags from a "Name = value; Name = value" registry string and lists only the
' roles that have a password. OK checks the password, writes role and flags to the registry and to
' the source object, then closes the window; Cancel just closes it.
Imports PWID
Imports PWUtil4
Imports Microsoft.Win32


Public Class ctrlUserLogin
    Inherits System.Windows.Forms.UserControl
    Implements PWID.IPACTwareControl

    Private Const COEMSERVICE As String = "OemService"
    Private Const CADMINISTRATOR As String = "Administrator"

    ''' <summary>
    ''' Role captions indexed by zero-based role number; SetLanguage fills indices 0 to 4, and the
    ''' same index is the combo item data and the password slot.
    ''' </summary>
    Private m_UserRoleStr(0 To 5) As String

    Private m_PWWindow As IPACTwareWindow
    Private m_PWEvent As IPACTwareControlEvents
    Private m_Source As clsPWUA

    Private m_Language As clsControlLanguageHelper
    '
    '   Steuerelement initialisieren
    '--------------------------------------------------------------------------------
    Public Sub New()
        '
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        '
        MyBase.New()
        InitializeComponent()

        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)

    End Sub
    '
    ' Sprache einstellen
    '--------------------------------------------------------------------------------
    Private Sub SetLanguage()
        Dim LanguageClass As String

        LanguageClass = TypeName(Me)

        m_UserRoleStr(0) = MainLanguage.GetString(LanguageClass, "Observer", "Beobachter")
        m_UserRoleStr(1) = MainLanguage.GetString(LanguageClass, "Operator", "Bediener")
        m_UserRoleStr(2) = MainLanguage.GetString(LanguageClass, "Maintenance", "Wartungs-Personal")
        m_UserRoleStr(3) = MainLanguage.GetString(LanguageClass, "Planning", "Planungs Ingenieur")
        m_UserRoleStr(4) = MainLanguage.GetString(LanguageClass, CADMINISTRATOR, CADMINISTRATOR)

        m_Language.Update()

        m_PWWindow.Caption = MainLanguage.GetString(LanguageClass, LanguageClass, "PACTware Login")
    End Sub
    '
    '   Dokument initialisieren
    '--------------------------------------------------------------------------------
    Public Function Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements PWID.IPACTwareControl.Initialise
        m_PWEvent = eventsink
        ' The same eventsink object serves as both event sink and window, so the host must
        ' implement both interfaces on it.
        m_PWWindow = eventsink
        m_Source = srcobj

        SetLanguage()

        Return True
    End Function
    '
    ' Sprache einstellen
    '--------------------------------------------------------------------------------
    Public Property Language() As Integer Implements IPACTwareControl.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            Try
                TraceIn()
                MainLanguage.SetLanguageLcid(Value, False)
                SetLanguage()
                TraceOut(Nothing)
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        End Set
    End Property
    '
    ' Control entladen
    '--------------------------------------------------------------------------------
    Public Function Unload() As Boolean Implements IPACTwareControl.Unload
        ' The host is notified before the references are dropped; after this, calls that reach
        ' m_PWWindow or m_Source would fail.
        m_PWEvent.OnUnload()
        m_PWEvent = Nothing
        m_PWWindow = Nothing
        m_Source = Nothing
        Return True
    End Function
    ' 
    ' OK-Button gedrückt
    '--------------------------------------------------------------------------------
    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        Dim lUserRole As Long

        Dim regstr As String

        lUserRole = GetComboItemData(cmbUser)

        If clsHash.ValidatePassword(lUserRole, txtPassword.Text) Then
            ' Str puts a leading space before non-negative numbers, so Trim makes role 3 stored as
            ' "3".
            clsRegistry.SetRegValue(Registry.CurrentUser, PACTware.LocalMachineRegistryPath, clsPACTware.CSETTINGSUSER, "UserRole", Trim(Str(lUserRole)))


            ' Built in the same format OnLoad parses, e.g. OEM checked and Administrator unchecked
            ' gives "OemService = 1; Administrator = 0".
            regstr = COEMSERVICE + " = " + clsCheckbox.GetCheckbox(chkOEMService, "1", "0") + _
                     "; " + CADMINISTRATOR + " = " + clsCheckbox.GetCheckbox(chkAdministrator, "1", "0")
            m_Source.ExtendedSettings = regstr
            clsRegistry.SetRegValue(Registry.CurrentUser, clsRegistry.CREGPATHUSER, clsPACTware.CSETTINGSUSER, "ExtendedSettings", regstr)

            ' Combo data is zero-based while the enum is offset by one, so role index 2 is stored
            ' as enum value 3.
            m_Source.UserRole = CType(lUserRole + 1, PACTwareEnumUserRole)

            m_PWWindow.Unload()
        Else
            txtPassword.Focus()

            ' On a wrong password, focus returns to the password box and a separate dialog is
            ' shown; nothing is saved.
            frmPasswordInputBlocked.FactoryShowDialog(Me)
        End If
    End Sub
    ' 
    ' Cancel-Button gedrückt
    '--------------------------------------------------------------------------------
    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_PWWindow.Unload()
    End Sub
    '
    '   Control geladen
    '--------------------------------------------------------------------------------
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        Try
            TraceIn()

            ' Enter triggers OK and Escape triggers Cancel on the hosting form.
            ParentForm.AcceptButton = btOk
            ParentForm.CancelButton = btCancel

            Dim lUserRole As Long

            Dim regstr As String
            Dim entryText As String
            Dim settingName As String

            regstr = CStr(clsRegistry.GetRegValue(Registry.CurrentUser, clsRegistry.CREGPATHUSER, clsPACTware.CSETTINGSUSER, "ExtendedSettings", ""))
            ' The loop ends only once regstr is empty, so each NextString call has to consume the
            ' entry it returns from regstr.
            Do While regstr <> ""
                entryText = clsStringUtil.NextString(regstr, ";", "", False)

                If entryText <> "" Then
                    settingName = clsStringUtil.NextString(entryText, "=", "", True)

                    ' Names other than the two known ones are skipped. Val ignores leading blanks,
                    ' so " 1" sets the box to 1.
                    Select Case settingName
                        Case COEMSERVICE : clsCheckbox.SetCheckbox(chkOEMService, CShort(Val(entryText)))
                        Case CADMINISTRATOR : clsCheckbox.SetCheckbox(chkAdministrator, CShort(Val(entryText)))
                    End Select
                End If
            Loop

            'Ab PACTware 3.0 und höher wird gejuserverwaltet 
            lUserRole = Val(clsRegistry.GetRegValue(Registry.CurrentUser, PACTware.LocalMachineRegistryPath, clsPACTware.CSETTINGSUSER, "UserRole", "4"))

            ' Roles without a stored password never appear, so the remembered role (default 4 when
            ' no registry value exists) may match no item.
            For i As Short = 0 To 4
                If clsHash.PasswordAvailable(i) Then
                    AddComboItem(cmbUser, m_UserRoleStr(i), i)
                End If
            Next

            SetComboItemData(cmbUser, lUserRole, 0, True)

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        ' Called outside the Try, so the base Load handling still runs when restoring settings
        ' fails.
        MyBase.OnLoad(e)
    End Sub

    Private Sub cmbUser_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbUser.SelectedIndexChanged
        Dim lUserRole As Integer
        Dim extraFlagsAllowed As Boolean

        lUserRole = GetComboItemData(cmbUser)

        ' Only role index 2 and above may set the extra flags; clearing them for lower roles
        ' ensures OK never saves them as set for those roles.
        extraFlagsAllowed = lUserRole >= 2

        chkAdministrator.Enabled = extraFlagsAllowed
        chkOEMService.Enabled = extraFlagsAllowed

        If Not extraFlagsAllowed Then
            chkAdministrator.Checked = False
            chkOEMService.Checked = False
        End If
    End Sub

End Class
