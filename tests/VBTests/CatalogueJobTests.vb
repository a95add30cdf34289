Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The device catalogue through the real frame, kernel, device object and stand-in DTMs.</summary>
<Collection("PWUtil4 globals")>
Public Class CatalogueJobTests
    Inherits ProgramHarness
    Private Const HART As String = "{036D1498-387B-11D4-86E1-00E0987270B9}"
    ''' <summary>
    ''' Stored beside the test binaries. The cache test deletes it so that the first run has to
    ''' scan.
    ''' </summary>
    Private Shared ReadOnly CatFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PACTWARE.CAT")

    ''' <summary>Any window but a progress window is noted and closed.</summary>
    Protected Overrides Function Unexpected(w As Form) As Boolean
        Return Not (TypeOf w Is PWPO.frmWindow AndAlso CType(w, PWPO.frmWindow).WindowTyp = PACTwareEnumWindowTyp.ID_WINDOW_PROGRESS)
    End Function

    <Fact>
    Public Sub ScanFindsTheRegisteredDtmsDeviceTypesWithTheirProtocols()
        Run(Sub()
                Dim cat = Scan()
                Dim modem = cat("StandIn HART Modem")
                Dim pt = cat("StandIn Pressure Transmitter")
                Assert.Equal({"StandIn HART Modem", "StandIn Pressure Transmitter", "StandIn Temperature Transmitter"}, cat.Keys.OrderBy(Function(s) s))
                ' The catalogue collections are 1-based. The modem supports HART and requires no
                ' protocol.
                Assert.Equal({"StandIn Devices", HART, "HART", "0"}, {modem.Vendor, modem.SupportedProtocols.Item(1).Id, modem.SupportedProtocols.Item(1).Name, CStr(modem.RequiredProtocols.Count)})
                ' The transmitter is the reverse of the modem: it requires HART and supports
                ' nothing.
                Assert.Equal({HART, "0"}, {pt.RequiredProtocols.Item(1).Id, CStr(pt.SupportedProtocols.Count)}) ' "required" only among the required
                Assert.Equal({"StandIn.PressureTransmitterDtm", "1.2.1", "pressure"}, {CType(pt, IPACTwareCatalogueNodeInfo).ProgId, CType(pt, IPACTwareCatalogueNodeInfo).SpecVersion,
                             CType(pt, IPACTwareCatalogueNodeInfo).Classifications.Item(1).Classification})
                ' Identification text for HART exists only for the transmitter. The modem's query
                ' returns "".
                Assert.Contains("deviceType=""0x01""", CType(pt, IPACTwareCatalogueNodeIdentInfo).GetIdentificationInformation(HART))
                Assert.Equal("", CType(modem, IPACTwareCatalogueNodeIdentInfo).GetIdentificationInformation(HART))
                ' The returned window id is looked up in the UI's window collection so that the
                ' About form's texts can be read.
                Dim about = k.UserInterface.ShowWindow(CType(pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "") ' About on a catalogue node
                Assert.Contains("StandIn Pressure Transmitter DTM", Texts(CType(CType(k.UserInterface, IPACTwareWindowCollection).Item(about), Form)))
            End Sub)
    End Sub

    <Fact>
    Public Sub FirstStartScansAndWritesTheCatalogueTheNextLoadsItEqualWithoutScanning()
        Dim first As String() = Nothing
        Dim second As String() = Nothing
        ' With no catalogue file, the first run must scan and write one.
        IO.File.Delete(CatFile)
        Run(Sub() first = Data(k.Catalogue))
        Dim written = IO.File.GetLastWriteTimeUtc(CatFile)
        Run(Sub() second = Data(k.Catalogue))
        Assert.Equal(3, first.Length)
        Assert.Equal(first, second)
        ' An unchanged write time shows that the second run loaded the file instead of scanning
        ' and rewriting it.
        Assert.Equal(written, IO.File.GetLastWriteTimeUtc(CatFile))
    End Sub

    ''' <summary>
    ''' Each node's persisted data is sorted so that the comparison does not depend on catalogue
    ''' order.
    ''' </summary>
    Private Shared Function Data(c As IPACTwareCatalogueNodeCollection) As String()
        Return Enumerable.Range(1, c.Count).Select(Function(i) CType(c.Item(i), IPACTwarePersistentData).GetData()).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub DtmClassThatFailsToCreateIsReportedAndSkipped()
        ' A fresh CLSID cannot collide with a real registration.
        Dim clsid = "CLSID\" & Guid.NewGuid.ToString("B").ToUpper
        Dim count = 0
        Using key = Registry.ClassesRoot.CreateSubKey(clsid) ' registered under the DTM category, but no class behind its ProgId
            key.CreateSubKey("ProgID").SetValue("", "StandIn.BrokenDtm")
            key.CreateSubKey("Implemented Categories\{036D1490-387B-11D4-86E1-00E0987270B9}").Close()
        End Using
        Try
            Run(Sub() count = Scan().Count, True)
        Finally
            ' The key is removed even when Run throws, so later tests see the registry without the
            ' broken entry.
            Registry.ClassesRoot.DeleteSubKeyTree(clsid)
        End Try
        Assert.Equal(3, count)
        Assert.Contains(Dialogs, Function(d) d.Contains("StandIn.BrokenDtm"))
    End Sub
End Class
