Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>Test double for PWID interfaces: a member answers from Calls (by method name, e.g. "get_Language"), else with its type's default.</summary>
Public Class PWFake
    Inherits RealProxy
    Implements IRemotingTypeInfo
    ''' <summary>
    ''' Keyed by the method name as the proxy receives it, so a property getter is "get_" followed
    ''' by the property name.
    ''' </summary>
    Public ReadOnly Calls As New Dictionary(Of String, Func(Of Object(), Object))

    Public Sub New()
        ' The base type is only a starting point: CanCastTo accepts any interface, so one proxy
        ' can be cast to every PWID interface the tests use.
        MyBase.New(GetType(IPACTwareDescriptor))
    End Sub

    Public ReadOnly Property Proxy As Object
        Get
            ' The object handed to the code under test; every call on it arrives in Invoke.
            Return GetTransparentProxy()
        End Get
    End Property

    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim c = CType(msg, IMethodCallMessage)
        Dim h As Func(Of Object(), Object) = Nothing
        Dim rt = CType(c.MethodBase, Reflection.MethodInfo).ReturnType
        ' With a handler, its result; without one, the default of a value return type (0 for
        ' Integer, False for Boolean), or Nothing for reference types and Subs.
        Dim r = If(Calls.TryGetValue(c.MethodName, h), h(c.Args), If(rt.IsValueType AndAlso rt IsNot GetType(Void), Activator.CreateInstance(rt), Nothing))
        ' Out arguments are not passed back (Nothing and count 0).
        Return New ReturnMessage(r, Nothing, 0, c.LogicalCallContext, c)
    End Function

    Public Function CanCastTo(t As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        ' Only interface casts succeed; a cast to a class fails.
        Return t.IsInterface
    End Function

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    ''' <summary>The UI kernel's ShowModalWindow(src, uityp, typinfo): hosts the control that src names in a modal form; script drives it once shown.</summary>
    Public Shared Function ShowModal(a As Object(), script As Action(Of Control)) As Object
        ' a(0) is the source, a(1) and a(2) are the interface type and type info; the source names
        ' the control's ProgId.
        Dim progid = CType(a(0), IPACTwareControlInformation).GetUserInterfaceProgId(a(1), a(2))
        ' The ProgId is taken as a type name in the source's own namespace and assembly, for
        ' example ctrlAbout from a PWErrorMsg source becomes PWErrorMsg.ctrlAbout.
        Dim ctrl = CType(Activator.CreateInstance(a(0).GetType().Assembly.GetType(a(0).GetType().Namespace & "." & progid)), Control)
        Dim wnd As New PWFake
        Dim failure As Exception = Nothing
        Using frm As New Form
            frm.Controls.Add(ctrl)
            ' The control ends its window through Unload, which closes the form so ShowDialog
            ' returns.
            wnd.Calls("Unload") = Function(x)
                                      frm.Close()
                                      Return True
                                  End Function
            ' Initialise runs before the form is shown, so the control is set up when the script
            ' starts.
            Assert.True(CType(ctrl, IPACTwareControl).Initialise(wnd.Proxy, a(0), a(1), a(2)))
            AddHandler frm.Shown, Sub()
                                      ' An exception inside the Shown handler would not reach the
                                      ' caller of ShowDialog; it is kept, the form is closed, and
                                      ' it is thrown again afterwards.
                                      Try
                                          script(ctrl)
                                      Catch ex As Exception
                                          failure = ex
                                          frm.Close()
                                      End Try
                                  End Sub
            frm.ShowDialog()
        End Using
        If failure IsNot Nothing Then Throw failure
        ' A fixed window id is returned for every window.
        Return "{1}"
    End Function
End Class

<Collection("PWUtil4 globals")>
Public Class PWUATests
    Implements IDisposable
    Private Const REG As String = "Software\PACTware\PACTware 4.0\"
    ''' <summary>
    ''' Role at index i corresponds to role value i + 1, as the login test asserts.
    ''' </summary>
    Private Shared ReadOnly Roles() As String = {"Observer", "Operator", "Maintenance", "Planning", "Administrator"}
    ''' <summary>
    ''' Root, key, value name and the value before the test (Nothing if it was absent), restored by
    ''' Dispose.
    ''' </summary>
    Private ReadOnly m_Saved As New List(Of Tuple(Of RegistryKey, String, String, Object))
    Private ReadOnly m_Reported As New List(Of String)

    Public Sub New()
        For Each r In Roles
            Keep(Registry.LocalMachine, "PWUA", r)
        Next
        ' Both user settings are saved too, because logging in may write them.
        Keep(Registry.CurrentUser, "Settings", "UserRole")
        Keep(Registry.CurrentUser, "Settings", "ExtendedSettings")
        Dim err As New PWFake
        err.Calls("Add") = Function(a)
                               m_Reported.Add(CStr(a(1)))
                               Return Nothing
                           End Function
        ' Errors reported through the global handler land in m_Reported; Login asserts it stays
        ' empty.
        PWUtil4.PWBOError = err.Proxy
    End Sub

    Private Sub Keep(root As RegistryKey, key As String, name As String)
        m_Saved.Add(Tuple.Create(root, key, name, PWUtil4.clsRegistry.GetRegValue(root, REG, key, name, Nothing)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        PWUtil4.PWBOError = Nothing
        For Each s In m_Saved
            ' Values that were absent are deleted; the others get their old value back.
            If s.Item4 Is Nothing Then PWUtil4.clsRegistry.DeleteRegValue(s.Item1, REG, s.Item2, s.Item3) Else PWUtil4.clsRegistry.SetRegValue(s.Item1, REG, s.Item2, s.Item3, s.Item4)
        Next
    End Sub

    ''' <summary>Stores the SHA-256 of each role's password (Nothing = role without password).</summary>
    Private Shared Sub SetPasswords(ParamArray pw() As String)
        Using sha = Security.Cryptography.SHA256.Create()
            ' Exactly five passwords are expected, one per role, in Roles order.
            For i = 0 To 4
                ' The hash is stored as upper-case hex without dashes; BitConverter.ToString joins
                ' bytes with "-", which Replace removes.
                If pw(i) Is Nothing Then PWUtil4.clsRegistry.DeleteRegValue(Registry.LocalMachine, REG, "PWUA", Roles(i)) Else PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "PWUA", Roles(i), BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(pw(i)))).Replace("-", ""))
            Next
        End Using
    End Sub

    ''' <summary>Loads the user administration as the kernel does (first type implementing the interface) and logs in.</summary>
    Private Function Login(script As Action(Of PWUA.ctrlUserLogin), ByRef name As String) As PACTwareEnumUserRole
        ' Takes the first type in PWUA that implements the interface.
        Dim t = Reflection.Assembly.Load("PWUA").GetTypes().First(Function(x) GetType(IPACTwareUserAuthentication).IsAssignableFrom(x))
        Dim ua = CType(Activator.CreateInstance(t), IPACTwareUserAuthentication)
        Dim kernel As New PWFake
        Dim ui As New PWFake
        ui.Calls("ShowModalWindow") = Function(a) PWFake.ShowModal(a, Sub(c) script(CType(c, PWUA.ctrlUserLogin)))
        kernel.Calls("UserInterface") = Function(a) ui.Proxy
        Assert.True(ua.Initialise(kernel.Proxy))
        ' Login shows the dialog through the fake UI; name comes back ByRef with the user name.
        Login = ua.Login(name)
        Assert.Equal(Login, ua.UserRole)
        Assert.Empty(m_Reported)
    End Function

    Private Shared Function Enter(c As PWUA.ctrlUserLogin, role As Integer, password As String) As Boolean
        ' Selects the combo item whose item data equals role; False when that role is not offered.
        If PWUtil4.clsComboBox.SetComboItemData(c.cmbUser, role, -1) < 0 Then Return False
        c.txtPassword.Text = password
        c.btOk.PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub RightPasswordGivesEachOfferedRoleAndIsPreselectedNextTime()
        ' Operator has no password and is therefore not offered; Maintenance has an empty
        ' password, which still counts as a password.
        SetPasswords("obs", Nothing, "", "plan", "a-long-administrator-password")
        Dim pw() As String = {"obs", Nothing, "", "plan", "a-long-administrator-password"}
        Dim name As String = ""
        For i = 0 To 4
            Dim offered As Integer
            Dim ok As Boolean
            Dim role = Login(Sub(c)
                                 offered = c.cmbUser.Items.Count
                                 ok = Enter(c, i, pw(i))
                                 If Not ok Then c.btCancel.PerformClick()
                             End Sub, name)
            ' Four of the five roles are offered, since the role without a password is left out.
            Assert.Equal(4, offered)
            Assert.Equal(pw(i) IsNot Nothing, ok)
            ' Example: i = 3 with "plan" gives role value 4; for i = 1 the role is not offered and
            ' the login is cancelled.
            Assert.Equal(If(ok, CType(i + 1, PACTwareEnumUserRole), PACTwareEnumUserRole.ID_USER_NOTHING), role)
            ' A user name is returned only after a successful login.
            Assert.Equal(ok, name <> "")
        Next
        Dim preselected As Integer = -1
        Login(Sub(c)
                  preselected = PWUtil4.clsComboBox.GetComboItemData(c.cmbUser)
                  c.btCancel.PerformClick()
              End Sub, name)
        ' The last successful login was as administrator (i = 4), so its item data 4 is
        ' preselected.
        Assert.Equal(4, preselected)
    End Sub

    <Fact>
    Public Sub WrongPasswordKeepsTheDialogAndCancelGivesNoRole()
        ' Only Operator and Administrator have passwords.
        SetPasswords(Nothing, "op", Nothing, Nothing, "admin")
        Dim stillOpen As Boolean
        Dim name As String = "x"
        Dim role = Login(Sub(c)
                             ' Operator (item data 1) is tried with the administrator's password,
                             ' which is wrong, so the dialog stays open.
                             Assert.True(Enter(c, 1, "admin"))
                             stillOpen = c.ParentForm.Visible
                             c.btCancel.PerformClick()
                         End Sub, name)
        Assert.True(stillOpen)
        Assert.Equal(PACTwareEnumUserRole.ID_USER_NOTHING, role)
        ' Cancel also clears the incoming name "x" to "".
        Assert.Equal("", name)
    End Sub
End Class
