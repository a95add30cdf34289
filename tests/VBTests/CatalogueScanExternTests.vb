Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>
''' The external catalogue scan (UseExternalCatalogScanner = 1), receiving side: the device object (fake kernel) starts the
''' scanner, here a script under the program's exe name in PATH that notes its arguments and dies when told; the scanner's
''' messages go into the receiver's window as WM_COPYDATA (no WM_COPYDATA between processes under Mono).
''' </summary>
<Collection("PWUtil4 globals")>
Public Class CatalogueScanExternTests
    Implements IDisposable
    ''' <summary>
    ''' Program key whose PATH value, read and written with an empty subkey, the constructor points
    ''' at the scanner's folder and Dispose puts back.
    ''' </summary>
    Private Const REG As String = "Software\PACTware\PACTware 4.0\"
    ''' <summary>
    ''' ProgIds the fake scanner reports in its PROGRESSSTATE, PROGIDDONE and ERROR messages, one
    ''' for each of the three nodes the in-process scan yields; index 0 is done before the scanner
    ''' dies, so it becomes the restart point.
    ''' </summary>
    Private Shared ReadOnly ProgIds() As String = {"StandIn.HartModemDtm", "StandIn.PressureTransmitterDtm", "StandIn.TemperatureTransmitterDtm"}
    ''' <summary>
    ''' Each instance gets its own random temp folder; the script's .args and .die files sit beside
    ''' it, so deleting the folder in Dispose removes all three.
    ''' </summary>
    Private ReadOnly Scanner As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName, "PWPO.exe")
    ''' <summary>
    ''' Read before the constructor overwrites it, with the test's base directory as the fallback
    ''' when unset, so Dispose always has a value to restore.
    ''' </summary>
    Private ReadOnly OldPath As String = PWUtil4.clsRegistry.GetRegValue(Registry.LocalMachine, REG, "", "PATH", AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Texts the device object hands to the kernel's Add, in arrival order; Log locks the list so
    ''' calls from other threads cannot corrupt it.
    ''' </summary>
    Private ReadOnly Logged As New List(Of String)

    Public Sub New()
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInDtms.exe")).GetType("StandInDtms.Installer").GetMethod("Register").Invoke(Nothing, Nothing)
        ' Points the program's PATH value at the scanner's folder, with a trailing separator.
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "", "PATH", IO.Path.GetDirectoryName(Scanner) & "/")
        ' The script appends its arguments as one line to <script>.args, so each start adds one
        ' line to what Started returns. It then checks for <script>.die every 0.1 s, up to 300
        ' times. When the file appears it deletes it and exits with 1, so a later .die file can
        ' kill a restarted run. Without it the script ends on its own after about 30 s, longer
        ' than Wait's 20 s limit.
        IO.File.WriteAllText(Scanner, "#!/bin/sh" & vbLf & "echo ""$*"" >> ""$0.args""" & vbLf &
                             "for i in $(seq 300); do if [ -e ""$0.die"" ]; then rm ""$0.die""; exit 1; fi; sleep 0.1; done" & vbLf)
        ' The test waits for chmod to finish, so the first start cannot fail because the script is
        ' not yet executable.
        Process.Start("chmod", "+x """ & Scanner & """").WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(IO.Path.GetDirectoryName(Scanner), True) ' a scanner still running ends by itself
        ' Tests in the shared collection run one after another, so restoring here gives the next
        ' test the old PATH.
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "", "PATH", OldPath)
    End Sub

    ''' <summary>The device object's GetCatalogueNodes; shown runs while the progress window is open (the receiver's form shown).</summary>
    Private Function Scan(external As Integer, Optional shown As Action(Of Form) = Nothing) As List(Of IPACTwareCatalogueNode)
        ' Each fake answers a member name through its Calls table, a handler that gets the call's
        ' arguments as an array.
        Dim kernel As New PWFake
        Dim ui As New PWFake
        Dim wnd As New PWFake
        Dim sink As New PWFake
        Dim nodes As New List(Of IPACTwareCatalogueNode)
        ' Set by the window's Unload; ShowProgressWindow waits on it, so the progress window stays
        ' "open" until the device object closes it.
        Dim unloaded As Boolean
        kernel.Calls("UserInterface") = Function(a) ui.Proxy
        kernel.Calls("get_Language") = Function(a) &H409
        ' The first argument is dropped and the rest are joined with '|': a trace sent as
        ' "TRACE:ID_LOG_WARNING|note" arrives here as the parts ID_LOG_WARNING and note, and is
        ' logged as "ID_LOG_WARNING|note".
        kernel.Calls("Add") = Function(a) Log(String.Join("|", a.Skip(1)))
        ui.Calls("ShowProgressWindow") = Function(a)
                                             ' OnLoad must come first: it hands the device object
                                             ' its window before the shown callback starts sending
                                             ' messages.
                                             CType(a(0), IPACTwareWindowEvents).OnLoad(CType(wnd.Proxy, IPACTwareWindow))
                                             ' Last picks the most recent receiver form if older
                                             ' ones of that type are still open.
                                             If shown IsNot Nothing Then shown(Application.OpenForms.OfType(Of PWDO_FDT12.frmProcessCommunication).Last)
                                             Wait(Function() unloaded)
                                             ' Blocks until Unload or fails after 20 s, then
                                             ' returns the window id the device object gets back.
                                             Return "{W}"
                                         End Function
        ' Returning True lets the scan go on after every progress report.
        wnd.Calls("OnProgress") = Function(a) True
        wnd.Calls("Unload") = Function(a)
                                  unloaded = True
                                  Return True
                              End Function
        sink.Calls("get_id") = Function(a) "{SINK}"
        sink.Calls("OnGetCatalogueNodes") = Function(a)
                                                Dim col = CType(a(0), IPACTwareCatalogueNodeCollection)
                                                ' The collection is 1-based, Item(1) to Item(Count);
                                                ' AddRange means nodes from several
                                                ' OnGetCatalogueNodes calls all accumulate.
                                                nodes.AddRange(Enumerable.Range(1, col.Count).Select(Function(i) col.Item(i)))
                                                Return Nothing
                                            End Function
        Dim pwdo As New PWDO_FDT12.clsPWDO
        ' Initialise must succeed before parameters and sinks are set.
        Assert.True(pwdo.Initialise(CType(kernel.Proxy, IPACTwareKernel)))
        ' The useExternalCatalogScanner attribute picks the path: 0 scans in process, 1 starts the
        ' external scanner.
        pwdo.OnSetParameter("<PACTware xmlns=""urn:pwpo-parameter""><Parameters><UseExternalCatalogScanner useExternalCatalogScanner=""" & external & """/></Parameters></PACTware>")
        ' The sink is attached before GetCatalogueNodes so that OnGetCatalogueNodes reaches it;
        ' nodes arrive only through the sink.
        CType(pwdo, IPACTwareDevice2).AddEventSink(CType(sink.Proxy, IPACTwareDeviceEvents2))
        CType(pwdo, IPACTwareDevice).GetCatalogueNodes()
        pwdo.Terminate()
        Return nodes
    End Function

    ''' <summary>
    ''' Returns Nothing so it can serve directly as the result of the kernel's Add handler.
    ''' </summary>
    Private Function Log(text As String) As Object
        SyncLock Logged
            Logged.Add(text)
        End SyncLock
        Return Nothing
    End Function

    Private Shared Sub Wait(cond As Func(Of Boolean))
        Dim until = Now.AddSeconds(20)
        ' DoEvents pumps this thread's message queue, so BeginInvoke'd work and form messages keep
        ' running while the condition is polled every 20 ms.
        While Not cond() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        ' Fails the test when the 20 s ran out with the condition still false.
        Assert.True(cond())
    End Sub

    Private Function Started() As String()
        ' One line for each start of the scanner, holding its arguments; empty before the first
        ' start.
        Return If(IO.File.Exists(Scanner & ".args"), IO.File.ReadAllLines(Scanner & ".args"), {})
    End Function

    ''' <summary>Each text as the scanner sends it: WM_COPYDATA, UTF-16 with its closing zero. The receiver hands each one on apart (BeginInvoke), so they are spaced.</summary>
    Private Shared Sub Send(frm As Form, ParamArray texts() As String)
        For Each t In texts
            ' UTF-16 copy with a terminating zero character.
            Dim s = Marshal.StringToHGlobalUni(t)
            ' COPYDATASTRUCT layout: a pointer-sized dwData, cbData, then the lpData pointer, each
            ' given a pointer-sized slot.
            Dim cds = Marshal.AllocHGlobal(3 * IntPtr.Size)
            Marshal.WriteIntPtr(cds, IntPtr.Zero)
            ' cbData counts bytes including the closing zero, e.g. "PROGRESSMAX:3" has 13
            ' characters, giving (13 + 1) * 2 = 28.
            Marshal.WriteInt32(cds, IntPtr.Size, (t.Length + 1) * 2)
            Marshal.WriteIntPtr(cds, 2 * IntPtr.Size, s)
            ' WndProc is protected, so it is called by reflection with message 0x4A and a zero
            ' wParam; the memory is freed right after, so the receiver must copy the text inside
            ' WndProc.
            GetType(PWDO_FDT12.frmProcessCommunication).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, New Object() {Message.Create(frm.Handle, &H4A, IntPtr.Zero, cds)})
            Marshal.FreeHGlobal(s)
            Marshal.FreeHGlobal(cds)
            Threading.Thread.Sleep(150)
        Next
    End Sub

    <Fact>
    Public Sub ScannerMessagesGiveTheInProcessCatalogueAndADyingScannerRestartsAfterTheLastDoneProgId()
        ' The in-process scan is the reference: each node's persistent data, prefixed with
        ' "CATNODE:", becomes one scanner message, so the external scan should hand back the same
        ' data.
        Dim inproc = Scan(0)
        Dim blob = inproc.Select(Function(n) "CATNODE:" & CType(n, IPACTwarePersistentData).GetData()).ToArray
        Dim hwnd = ""
        Assert.Equal(3, inproc.Count)
        Dim ext = Scan(1, Sub(frm)
                              ' The first start's arguments are just this switch, carrying the
                              ' receiver's window handle in decimal.
                              hwnd = "-CATALOGSCAN=" & frm.Handle.ToInt32
                              Wait(Function() Started().Length = 1)
                              ' First run: three ProgIds expected. The first one's node arrives
                              ' and is marked done, then a trace that goes to the kernel's log,
                              ' then the second ProgId's node without PROGIDDONE.
                              Send(frm, "PROGRESSMAX:3", "PROGRESSSTATE:0|" & ProgIds(0), blob(0), "PROGIDDONE:" & ProgIds(0), "TRACE:ID_LOG_WARNING|note", "PROGRESSSTATE:1|" & ProgIds(1), blob(1))
                              IO.File.WriteAllText(Scanner & ".die", "") ' dies within the second ProgId: its node is dropped
                              Wait(Function() Started().Length = 2)
                              ' The restarted run reports only the two remaining ProgIds; its
                              ' ERROR text goes to the log, and SCANDONE ends the scan.
                              Send(frm, "PROGRESSMAX:2", "PROGRESSSTATE:0|" & ProgIds(1), blob(1), "PROGIDDONE:" & ProgIds(1), "PROGRESSSTATE:1|" & ProgIds(2), "ERROR:" & ProgIds(2) & ": failed",
                                   blob(2), "PROGIDDONE:" & ProgIds(2), "SCANDONE")
                          End Sub)
        ' The restart carries the last ProgId marked done before the death; so the first run's
        ' undone second node is dropped and the result has three nodes, not four.
        Assert.Equal({hwnd, hwnd & " -LASTPROGID=" & ProgIds(0)}, Started())
        Assert.Equal(blob, ext.Select(Function(n) "CATNODE:" & CType(n, IPACTwarePersistentData).GetData()))
        ' TRACE keeps its text after the prefix; ERROR's text is logged from after "ERROR:".
        Assert.Equal({"ID_LOG_WARNING|note", ProgIds(2) & ": failed"}, Logged)
    End Sub

    <Fact>
    Public Sub ScannerDyingBeforeItsFirstProgIdEndsTheScanWithAWarning()
        Assert.Empty(Scan(1, Sub(frm)
                                 Wait(Function() Started().Length = 1)
                                 ' No PROGIDDONE has arrived before the death, so there is no last
                                 ' done ProgId to restart from.
                                 Send(frm, "PROGRESSMAX:3", "PROGRESSSTATE:0|" & ProgIds(0))
                                 IO.File.WriteAllText(Scanner & ".die", "")
                             End Sub))
        Assert.Single(Started()) ' not started again
        ' Exactly one log entry, identified by a fragment of its German text.
        Assert.Contains("nicht behebarer Fehler", Assert.Single(Logged))
    End Sub

    <Fact>
    Public Sub ScannerThatCannotBeStartedAgainEndsTheScan()
        Assert.Empty(Scan(1, Sub(frm)
                                 Wait(Function() Started().Length = 1)
                                 ' The first ProgId is marked done, so a restart is attempted, but
                                 ' the script is deleted first and the start fails.
                                 Send(frm, "PROGRESSMAX:3", "PROGRESSSTATE:0|" & ProgIds(0), "PROGIDDONE:" & ProgIds(0))
                                 IO.File.Delete(Scanner)
                                 IO.File.WriteAllText(Scanner & ".die", "")
                             End Sub))
        ' That failure is the single log entry, naming CreateCatalogue.
        Assert.Contains("CreateCatalogue", Assert.Single(Logged))
    End Sub
End Class
