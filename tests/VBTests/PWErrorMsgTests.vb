Imports System.Windows.Forms
Imports PWID
Imports Xunit

''' <summary>
''' Tests in this collection share the module globals and run one after another with the other
''' classes in it.
''' </summary>
<Collection("PWUtil4 globals")>
Public Class PWErrorMsgTests
    Implements IDisposable
    ''' <summary>
    ''' Created again for each test, because xUnit builds a new class instance per test; the
    ''' constructor initialises it and Dispose unloads it.
    ''' </summary>
    Private ReadOnly m_Addin As New PWErrorMsg.clsAddin
    ''' <summary>
    ''' One entry per error window, in the order shown, each as "source name: description" read off
    ''' the window.
    ''' </summary>
    Private ReadOnly m_Shown As New List(Of String)
    ''' <summary>
    ''' Descriptions the add-in passes to the fake kernel's Add; Dispose asserts this stays empty,
    ''' so no test may make the add-in report an error of its own.
    ''' </summary>
    Private ReadOnly m_Reported As New List(Of String)
    Private m_Acknowledged As Integer
    ''' <summary>
    ''' Answer reads this each time a window opens, so a test sets it before the Report whose window
    ''' should tick the box.
    ''' </summary>
    Private m_Ignore As Boolean

    ''' <summary>Loads the add-in as the frame does; the kernel's error list answers ids "SOURCE-n".</summary>
    Public Sub New()
        Dim kernel As New PWFake
        Dim ui As New PWFake
        ' Each requested id becomes a new fake error whose source and description are built from
        ' the id text by ErrorOf.
        kernel.Calls("get_ErrorItem") = Function(a) ErrorOf(CStr(a(0)))
        kernel.Calls("Acknowledge") = Function(a)
                                          m_Acknowledged += 1
                                          Return Nothing
                                      End Function
        kernel.Calls("Add") = Function(a)
                                  m_Reported.Add(CStr(a(1)))
                                  Return Nothing
                              End Function
        ui.Calls("get_Language") = Function(a) 1031
        ui.Calls("PACTwareKernel") = Function(a) kernel.Proxy
        ' The add-in's window is hosted in a real modal form and Answer drives it; the call
        ' returns only after that form has closed.
        ui.Calls("ShowModalWindow") = Function(a) PWFake.ShowModal(a, AddressOf Answer)
        ' If Initialise fails, construction fails and so does every test of the class.
        Assert.True(CType(m_Addin, IPACTwareAddinKernel).Initialise(ui.Proxy))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unload must succeed after each test, and no error may have been reported back through
        ' the kernel.
        Assert.True(CType(m_Addin, IPACTwareAddinKernel).Unload())
        Assert.Empty(m_Reported)
    End Sub

    Private Shared Function ErrorOf(id As String) As Object
        Dim err As New PWFake
        Dim src As New PWFake
        ' Worked example: id "A-2" gives source id "A", name "Device A" and description "failure
        ' A-2".
        src.Calls("get_id") = Function(a) id.Split("-"c)(0)
        src.Calls("get_Name") = Function(a) "Device " & id.Split("-"c)(0)
        err.Calls("get_Source") = Function(a) src.Proxy
        err.Calls("get_Description") = Function(a) "failure " & id
        Return err.Proxy
    End Function

    ''' <summary>The user reads the error window, ticks "ignore this source" if m_Ignore, and presses OK.</summary>
    Private Sub Answer(c As Control)
        ' The texts are recorded before the box is ticked, so m_Shown keeps what the user saw.
        m_Shown.Add(c.Controls("txtSource").Text & ": " & c.Controls("txtMessage").Text)
        CType(c.Controls("chkIgnore"), CheckBox).Checked = m_Ignore
        ' Pressing OK is the only step here that can end the window; if it did not close the form,
        ' ShowDialog in PWFake.ShowModal would not return.
        CType(c.Controls("btOk"), Button).PerformClick()
    End Sub

    Private Sub Report(id As String)
        CType(m_Addin, IPACTwareErrorhandlerEvents).OnAdd(id)
    End Sub

    <Fact>
    Public Sub ErrorIsShownUntilItsSourceIsIgnored()
        ' Trace: A-1 is shown unticked; A-2 is shown with ignore ticked, so A-3 from source A is
        ' not shown, while B-1 from another source still is; three windows and three
        ' acknowledgements.
        Report("A-1")
        m_Ignore = True
        Report("A-2")
        Report("A-3")
        Report("B-1")
        Assert.Equal({"Device A: failure A-1", "Device A: failure A-2", "Device B: failure B-1"}, m_Shown)
        Assert.Equal(3, m_Acknowledged)
    End Sub

    <Fact>
    Public Sub ShowDialogOnDeviceErrorTurnsWindowsOff()
        ' {0} is filled first with 0 and then with 1, turning the dialog off and on again.
        Dim param = "<PACTware xmlns=""urn:p""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""{0}""/></Parameters></PACTware>"
        CType(m_Addin, IPACTwareProgramParameterEvents).OnSetParameter(String.Format(param, 0))
        Report("A-1")
        ' With the setting at 0, A-1 opens no window at all.
        Assert.Empty(m_Shown)
        CType(m_Addin, IPACTwareProgramParameterEvents).OnSetParameter(String.Format(param, 1))
        Report("A-2")
        Assert.Equal({"Device A: failure A-2"}, m_Shown)
    End Sub

    <Fact>
    Public Sub AboutWindowShowsTheAddin()
        Dim name As String = ""
        ' The about window is requested directly, with the add-in as source and empty type info.
        PWFake.ShowModal({m_Addin, PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, ""}, Sub(c)
                                                                                       name = c.Controls("lblName").Text
                                                                                       CType(c.Controls("btOk"), Button).PerformClick()
                                                                                   End Sub)
        Assert.Equal(CType(m_Addin, IPACTwareInfomation).Name, name)
        ' Rules out the case where both names are empty.
        Assert.NotEqual("", name)
    End Sub
End Class
