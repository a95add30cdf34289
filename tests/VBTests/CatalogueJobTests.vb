Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The device catalogue job (issue 11) through the real frame, kernel, device object and stand-in DTMs.</summary>
<Collection("PWUtil4 globals")>
Public Class CatalogueJobTests
    Private Const REG As String = "Software\PACTware\PACTware 4.0\", HART As String = "{036D1498-387B-11D4-86E1-00E0987270B9}"
    Private Shared ReadOnly CatFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PACTWARE.CAT")
    Private ReadOnly Dialogs As New List(Of String)

    ''' <summary>Runs the program's Main (administrator login), script on its kernel, then exit; windows other than progress windows are noted and closed.</summary>
    Private Sub Run(script As Action(Of IPACTwareKernel))
        Registry.LocalMachine.DeleteSubKeyTree(REG, False)
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInDtms.exe")).GetType("StandInDtms.Installer").GetMethod("Register").Invoke(Nothing, Nothing)
        Dim failure As Exception = Nothing, started As Boolean, tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f In Application.OpenForms.Cast(Of Form).ToArray()
                                    Dim login = f.Controls.OfType(Of PWUA.ctrlUserLogin).FirstOrDefault
                                    If login IsNot Nothing Then
                                        PWUtil4.clsComboBox.SetComboItemData(login.cmbUser, 4, -1)
                                        login.btOk.PerformClick()
                                    ElseIf TypeOf f Is PWPO.frmMain AndAlso f.Visible AndAlso Not started Then
                                        started = True
                                        f.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                script(CType(f, PWPO.frmMain).PACTwareKernel)
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            f.Close()
                                                                        End Sub))
                                    ElseIf f.Visible AndAlso Not TypeOf f Is PWPO.frmMain AndAlso Not (TypeOf f Is PWPO.Wnd AndAlso CType(f, PWPO.Wnd).WndTyp = PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS) Then
                                        Dialogs.Add(Texts(f))
                                        f.Close()
                                    End If
                                Next
                            End Sub
        tm.Start()
        Try
            Reflection.Assembly.Load("PWPO").EntryPoint.Invoke(Nothing, Nothing)
        Finally
            tm.Dispose()
        End Try
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private Shared Function Texts(c As Control) As String
        Return c.Text & " " & String.Join(" ", c.Controls.Cast(Of Control).Select(AddressOf Texts))
    End Function

    ''' <summary>A rescan through the kernel; the catalogue once the kernel has taken the new nodes.</summary>
    Private Shared Function Scan(k As IPACTwareKernel) As Dictionary(Of String, IPACTwareCatalogueNode)
        Dim old = k.Catalogue, t = Date.Now.AddSeconds(30)
        Assert.True(CType(k, IPACTwareAction).ScanDeviceCatalogue())
        While k.Catalogue Is old AndAlso Date.Now < t
            Application.DoEvents()
        End While
        Return Enumerable.Range(1, k.Catalogue.Count).Select(Function(i) k.Catalogue.Item(i)).ToDictionary(Function(n) n.Name)
    End Function

    <Fact>
    Public Sub ScanFindsTheRegisteredDtmsDeviceTypesWithTheirProtocols()
        Run(Sub(k)
                Dim cat = Scan(k), modem = cat("StandIn HART Modem"), pt = cat("StandIn Pressure Transmitter")
                Assert.Equal({"StandIn HART Modem", "StandIn Pressure Transmitter", "StandIn Temperature Transmitter"}, cat.Keys.OrderBy(Function(s) s))
                Assert.Equal({"StandIn Devices", HART, "HART", "0"}, {modem.Vendor, modem.SupportedProtocols.Item(1).Id, modem.SupportedProtocols.Item(1).Name, CStr(modem.RequiredProtocols.Count)})
                Assert.Equal({HART, "0"}, {pt.RequiredProtocols.Item(1).Id, CStr(pt.SupportedProtocols.Count)}) ' "required" only among the required
                Assert.Equal({"StandIn.PressureTransmitterDtm", "1.2.1", "pressure"}, {CType(pt, IPACTwareCatalogueNodeInfo).ProgId, CType(pt, IPACTwareCatalogueNodeInfo).SpecVersion,
                             CType(pt, IPACTwareCatalogueNodeInfo).Classifications.Item(1).Classification})
                Assert.Contains("deviceType=""0x01""", CType(pt, IPACTwareCatalogueNodeIdentInfo).GetIdentificationInformation(HART))
                Assert.Equal("", CType(modem, IPACTwareCatalogueNodeIdentInfo).GetIdentificationInformation(HART))
                Dim about = k.UserInterface.ShowWindow(CType(pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "") ' About on a catalogue node
                Assert.Contains("StandIn Pressure Transmitter DTM", Texts(CType(CType(k.UserInterface, IPACTwareWindowCollection).Item(about), Form)))
            End Sub)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub FirstStartScansAndWritesTheCatalogueTheNextLoadsItEqualWithoutScanning()
        Dim first As String() = Nothing, second As String() = Nothing
        IO.File.Delete(CatFile)
        Run(Sub(k) first = Data(k.Catalogue))
        Dim written = IO.File.GetLastWriteTimeUtc(CatFile)
        Run(Sub(k) second = Data(k.Catalogue))
        Assert.Equal(3, first.Length)
        Assert.Equal(first, second)
        Assert.Equal(written, IO.File.GetLastWriteTimeUtc(CatFile))
    End Sub

    Private Shared Function Data(c As IPACTwareCatalogueNodeCollection) As String()
        Return Enumerable.Range(1, c.Count).Select(Function(i) CType(c.Item(i), IPACTwarePersistentData).GetData()).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub DtmClassThatFailsToCreateIsReportedAndSkipped()
        Dim clsid = "CLSID\" & Guid.NewGuid.ToString("B").ToUpper, count = 0
        Using k = Registry.ClassesRoot.CreateSubKey(clsid) ' registered under the DTM category, but no class behind its ProgId
            k.CreateSubKey("ProgID").SetValue("", "StandIn.BrokenDtm")
            k.CreateSubKey("Implemented Categories\{036D1490-387B-11D4-86E1-00E0987270B9}").Close()
        End Using
        Try
            Run(Sub(k) count = Scan(k).Count)
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree(clsid)
        End Try
        Assert.Equal(3, count)
        Assert.Contains(Dialogs, Function(d) d.Contains("StandIn.BrokenDtm"))
    End Sub
End Class
