Imports PWID
Imports PWUtil4

''' <summary>
''' User administration loaded by the kernel (registry key &lt;REG&gt;\PWUA). Login shows ctrlUserLogin
''' modally through the UI kernel; the control checks the chosen role's password and sets UserRole
''' and ExtendedSettings here. Cancel leaves ID_USER_NOTHING.
''' </summary>
Public Class clsPWUA
    Inherits clsPWBase
    Implements IPACTwareUserAuthentication
    Implements IPACTwareControlInformation

    ''' <summary>
    ''' Initialise sets the kernel and Terminate clears it. If Login runs outside that window, the
    ''' call on this Nothing reference throws and is caught. Login then returns ID_USER_NOTHING,
    ''' because the role was reset just before the call.
    ''' </summary>
    Private m_Kernel As IPACTwareKernel
    ''' <summary>
    ''' The login control writes this through the Friend setter of UserRole while the modal window
    ''' is open. Login hands the value back when the window closes.
    ''' </summary>
    Private m_UserRole As PACTwareEnumUserRole = PACTwareEnumUserRole.ID_USER_NOTHING
    Private m_UserName As String = ""
    Private m_ExtendedSettings As String = ""

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PWUA
        End Get
    End Property

    ''' <summary>
    ''' Sets up the PACTware and MainLanguage globals, which the Language property and the other
    ''' modules rely on. It returns False when any of these steps throws.
    ''' </summary>
    Public Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean Implements IPACTwareUserAuthentication.Initialise
        Initialise = False
        Try
            TraceIn()
            m_Kernel = kernel
            PACTware = New clsPACTware
            MainLanguage = New clsLanguage(PACTware, "PWUALNG", "PWHLPGER.CHM", "GER", "Deutsch", &H407)
            MainLanguage.SetLanguageLcid(kernel.Language, False)
            Initialise = True
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    Public Sub Terminate() Implements IPACTwareUserAuthentication.Terminate
        m_Kernel = Nothing
    End Sub

    Public Function Login(ByRef name As String, Optional ByVal password As String = "", Optional ByVal connect As String = "") As PACTwareEnumUserRole Implements IPACTwareUserAuthentication.Login
        Try
            TraceIn()
            ' Without this reset, a cancelled or failed dialog would hand back the role of the
            ' previous login.
            m_UserRole = PACTwareEnumUserRole.ID_USER_NOTHING
            ' Blocks until the window closes. The kernel hosts whatever control
            ' GetUserInterfaceProgId names for PW_FRM_USERDEFINED.
            m_Kernel.UserInterface().ShowModalWindow(Me, PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "")
            ' The Windows account name is reported only when a role was granted, so a cancelled
            ' login leaves the name empty.
            m_UserName = If(m_UserRole = PACTwareEnumUserRole.ID_USER_NOTHING, "", Environment.UserName)
            name = m_UserName
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return m_UserRole
    End Function

    ''' <summary>
    ''' Only the user-defined window type maps to the login control. Every other type gets "", so
    ''' there is no control for it.
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Return If(typ = PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "ctrlUserLogin", "")
    End Function

    Public Property UserRole() As PACTwareEnumUserRole Implements IPACTwareUserAuthentication.UserRole
        Get
            Return m_UserRole
        End Get
        Friend Set(ByVal value As PACTwareEnumUserRole)
            m_UserRole = value
        End Set
    End Property

    Public ReadOnly Property UserName() As String Implements IPACTwareUserAuthentication.UserName
        Get
            Return m_UserName
        End Get
    End Property

    Public Property ExtendedSettings() As String Implements IPACTwareUserAuthentication.ExtendedSettings
        Get
            Return m_ExtendedSettings
        End Get
        Friend Set(ByVal value As String)
            m_ExtendedSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Both accessors go through MainLanguage, so this property needs Initialise to have run first.
    ''' </summary>
    Public Property Language() As Integer Implements IPACTwareUserAuthentication.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal value As Integer)
            MainLanguage.SetLanguageLcid(value)
        End Set
    End Property
End Class
