Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports PWID
Imports Xunit

''' <summary>Online operations through the real frame, kernel, device object and the stand-in DTMs: HART modem, its loop, a pressure transmitter.</summary>
<Collection("PWUtil4 globals")>
Public Class OnlineJobTests
    Inherits ProgramHarness
    Private modem As IPACTwareProjectNode
    Private loop1 As IPACTwareProjectNode
    Private dev As IPACTwareProjectNode

    ''' <summary>The modem at top level and the pressure transmitter below its loop, as the user adds them.</summary>
    Private Sub AddLoop()
        modem = Add(Nothing, "Modem")
        ' The modem's first child is the loop the transmitter goes below.
        loop1 = modem.Childs.Item(1)
        dev = Add(loop1, "Pressure")
    End Sub

    ''' <summary>The project tree's lines (the first tree view of the main window).</summary>
    Private Function Tree() As String
        ' Pending tree updates are processed first, so the text reflects the latest online states.
        Application.DoEvents()
        ' The project tree is the first tree view with an empty Name.
        Dim tv = All(f).OfType(Of TreeView).First(Function(t) t.Name = "")
        ' Lines are joined with '|' in depth-first order, a parent before its children, so
        ' Contains and EndsWith can check neighbouring lines.
        Return String.Join("|", Flat(tv.Nodes).Select(Function(t) t.Text))
    End Function

    Private Shared Function Flat(ns As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Recurses into each node's children right after the node itself.
        Return ns.Cast(Of TreeNode).SelectMany(Function(t) {t}.Concat(Flat(t.Nodes)))
    End Function

    ''' <summary>The value of a parameter in the device DTM's data set, and the simulated device on the modem's loop.</summary>
    Private Function DtmValue(name As String) As String
        ' Reads the DTM's "FDT" data set and takes the value attribute following the parameter's
        ' name, e.g. 'Damping" value="7"' gives "7"; "" when there is no match. The name goes into
        ' the pattern unescaped.
        Return Regex.Match(CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter).GetParameters("FDT"), name & """ value=""([^""]*)").Groups(1).Value
    End Function

    Private Function Device() As Object
        ' Late-bound access to the first simulated device of the modem.
        Return modem.GetObjectPointer().Devices(0)
    End Function

    <Fact>
    Public Sub ConnectUploadDownloadDisconnectOfADeviceBelowTheLoop()
        Run(Sub()
                AddLoop()
                ' Connecting the device also brings its modem online, as the tree check below
                ' shows.
                Assert.True(p.ConnectNode(Id(dev), False))
                ' Connecting is asynchronous; Until returns False if the text never appears.
                Assert.True(Until(Function() Tree().Contains("Pressure Transmitter (online)")))
                Assert.Contains("StandIn HART Modem (online)|<0>[HART loop] StandIn Pressure Transmitter (online)", Tree())
                ' Changing the simulated device first lets the upload be recognised by its value.
                Device().Values("Damping") = "7"
                Assert.True(p.UploadNode(Id(dev), False))
                Assert.True(Until(Function() DtmValue("Damping") = "7"))
                Dim dtm = CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter)
                ' The DTM's data set is edited as text, so the download has a different value to
                ' send.
                Assert.True(dtm.SetParameters("FDT", dtm.GetParameters("FDT").Replace("Damping"" value=""7", "Damping"" value=""3")))
                Assert.True(p.DownloadNode(Id(dev), False))
                Assert.True(Until(Function() Device().Values("Damping") = "3"))
                Assert.True(p.DisconnectNode(Id(dev)))
                ' The device line loses "(online)" while the modem stays connected.
                Assert.True(Until(Function() Tree().EndsWith("Pressure Transmitter")))
                Assert.Contains("StandIn HART Modem (online)", Tree())
            End Sub)
    End Sub

    <Fact>
    Public Sub TwoUploadsInARowEachBringTheDevicesValue()
        Run(Sub()
                AddLoop()
                Assert.True(p.ConnectNode(Id(dev), False))
                ' Two different values, so the second upload cannot pass on the first one's
                ' result.
                For Each v In {"4", "9"}
                    Device().Values("UpperRange") = v
                    Assert.True(p.UploadNode(Id(dev), False))
                    Assert.True(Until(Function() DtmValue("UpperRange") = v))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub ScanListOfTheModemListsTheDevicesOnItsLoop()
        Run(Sub()
                AddLoop()
                Assert.True(p.ConnectNode(Id(modem), False))
                Dim menu = CType(modem, IPACTwareProjectNodeInt).GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL)
                ' The scan list item is identified by its UiTypInfo, not by its caption.
                Dim scan = Enumerable.Range(1, menu.Count).Select(Function(i) menu.Item(i)).Single(Function(m) m.UiTypInfo = "##SCANLIST##")
                ' ShowWindow returns the window id, used to fetch the form from the window
                ' collection.
                Dim w = CType(CType(f, IPACTwareWindowCollection).Item(CType(f, IPACTwareUIKernel).ShowWindow(CType(modem, IPACTwareDescriptor), scan.UiTyp, scan.UiTypInfo)), Form)
                Dim tv = All(w).OfType(Of TreeView).Single
                Dim lv = All(w).OfType(Of ListView).Single
                ' The scan fills the tree asynchronously; two nodes means both devices on the loop
                ' were found.
                Assert.True(Until(Function() tv.Nodes.Count = 2))
                Dim tags = tv.Nodes.Cast(Of TreeNode).Select(Function(t)
                                                                 tv.SelectedNode = t
                                                                 ' Selecting a tree node fills the list view; the
                                                                 ' second column of its TAG and BUSADDRESS rows gives
                                                                 ' e.g. "PT-101,0".
                                                                 Return String.Join(",", lv.Items.Cast(Of ListViewItem).Where(Function(i) i.Text = "TAG" Or i.Text = "BUSADDRESS").Select(Function(i) i.SubItems(1).Text))
                                                             End Function).ToArray
                Assert.Equal({"PT-101,0", "TT-201,1"}, tags)
            End Sub)
    End Sub

    <Fact>
    Public Sub DeviceWithoutCommunicationParentStaysOfflineAndUploadAsksToConnect()
        Run(Sub()
                AddLoop()
                Dim file = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".PW4")
                Dim x As New Xml.XmlDocument
                Dim devid = Id(dev)
                Assert.True(CType(f.PACTwareKernel, IPACTwareAction).SaveProject(file))
                x.Load(file) ' the transmitter moved to top level by hand
                ' Giving the device the modem's ParentNode value, that of a top-level node, makes
                ' it top level after reopening.
                CType(x.SelectSingleNode("//ProjectNode[@NodeId='" & devid & "']"), Xml.XmlElement).SetAttribute("ParentNode", x.SelectSingleNode("//ProjectNode[@NodeId='" & Id(modem) & "']/@ParentNode").Value)
                x.Save(file)
                Assert.True(CType(f.PACTwareKernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                ' Reopening replaced the nodes, so dev is fetched again by its saved id.
                dev = p.Collection.Item(devid)
                Assert.Equal(0, dev.Parents.Count)
                p.ConnectNode(devid, False)
                ' With only 5 s allowed, Until is expected to time out, so the state stays
                ' ID_OSTATE_NOCONNECTION.
                Assert.False(Until(Function() dev.OnlineState <> PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION, 5))
                ' Uploading from an unconnected node asks through a message box, recorded in Msgs
                ' below.
                p.UploadNode(devid, False)
                IO.File.Delete(file)
            End Sub, True)
        Assert.Empty(Dialogs)
        ' That question is the only message, naming the device by its tree text.
        Assert.Equal({"Das Gerät '<0>[HART loop] StandIn Pressure Transmitter' ist nicht verbunden." & vbCrLf & "Soll die Verbindung aufgebaut werden?"}, Msgs)
    End Sub
End Class
