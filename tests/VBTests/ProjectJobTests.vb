Imports System.Windows.Forms
Imports PWID
Imports Xunit

''' <summary>Devices in the project through the real frame, kernel, device object and the stand-in DTMs.</summary>
<Collection("PWUtil4 globals")>
Public Class ProjectJobTests
    Inherits ProgramHarness

    ''' <summary>The stand-ins in the catalogue (a catalogue file from before they were registered is rescanned).</summary>
    Protected Overrides Sub Prepare()
        ' The tests here use three catalogue devices (modem, temperature and pressure
        ' transmitters). With fewer entries, Scan rescans and waits up to 30 s for the kernel to
        ' hold a new catalogue.
        If K.Catalogue.Count < 3 Then Scan()
    End Sub

    ''' <summary>caption(children) of a node's subtree.</summary>
    Private Shared Function Dump(n As IPACTwareProjectNode) As String
        ' Childs is indexed from 1, so the range 1..Count covers every child. Each child is dumped
        ' recursively, so a modem whose channel holds a device with two sensors gives
        ' "Modem(loop(device(Sensor 1;Sensor 2)))".
        Dim c = Enumerable.Range(1, n.Childs.Count).Select(Function(i) Dump(n.Childs.Item(i)))
        Return n.Caption & If(n.Childs.Count = 0, "", "(" & String.Join(";", c) & ")")
    End Function

    <Fact>
    Public Sub DeviceAddedOnTheModemGoesBelowItsChannelWithItsOwnChannels()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                ' The parent passed is the modem itself, not its channel, yet the expected dump
                ' shows the device below the modem's only channel, "HART loop".
                Add(modem, "Temperature")
                Assert.Equal("StandIn HART Modem(HART loop(<1>[HART loop] StandIn Temperature Transmitter(Sensor 1;Sensor 2)))", Dump(modem))
            End Sub)
    End Sub

    <Fact>
    Public Sub DeviceAddedOnAModemWithTwoFittingChannelsGoesWhereTheUserChooses()
        Run(Sub()
                ' a second HART channel node, as a project holds it
                Dim modem = Add(Nothing, "Modem")
                Dim loop1 = modem.Childs.Item(1)
                ' The blob is the first channel's persistent data with its id swapped for a fresh
                ' GUID and its caption text changed, so it describes a second, distinct channel.
                Dim data = CType(loop1, IPACTwarePersistentData).GetData().Replace(Id(loop1), PWUtil4.clsGuid.GetGuid).Replace(">HART loop<", ">HART loop 2<")
                ' The modem's device object builds the node from the blob below the modem, so the
                ' modem now has two channels that fit a HART device.
                Assert.True(CType(modem.CatalogueObject.DeviceObject, IPACTwareDeviceInt).CreateNodeFromBlob(CType(modem, IPACTwareDescriptor), data))
                Dim asked = ""
                ' The ticks are handled while Add below is still running, for as long as the
                ' message loop keeps pumping. Each tick looks for the channel selection control in
                ' any open form.
                Dim tm As New Timer With {.Interval = 50, .Enabled = True}
                AddHandler tm.Tick, Sub()
                                        Dim sel = Application.OpenForms.Cast(Of Form).SelectMany(Function(w) w.Controls.OfType(Of PWDO_FDT12.ctrlChannelSelection)).FirstOrDefault
                                        If sel Is Nothing Then Return
                                        Dim lv = sel.Controls.OfType(Of ListView).Single
                                        ' Records the second column of every listed channel, so
                                        ' the assertion further down can check that both channels
                                        ' were offered.
                                        asked = String.Join(";", lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                                        ' Stopped before the click, so no later tick acts on the
                                        ' list again.
                                        tm.Stop()
                                        lv.Items(0).Selected = False
                                        ' Only the second entry stays selected, so the device goes
                                        ' below "HART loop 2" and the first channel stays empty,
                                        ' as the final dump expects.
                                        lv.Items(1).Selected = True
                                        sel.Controls.OfType(Of Button).Single(Function(b) b.Text = "&OK").PerformClick()
                                    End Sub
                Add(modem, "Pressure")
                tm.Dispose()
                Assert.Equal("HART loop;HART loop 2", asked)
                Assert.Equal("StandIn HART Modem(HART loop;HART loop 2(<0>[HART loop 2] StandIn Pressure Transmitter))", Dump(modem))
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyPastedOnTheModemGetsANewIdBelowItsChannel()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Dim dev = Add(modem, "Temperature")
                Dim loop1 = modem.Childs.Item(1)
                ' The device is first copied into the kernel's clipboard project. The paste below
                ' then names the clipboard node as the source and the modem as the parent.
                Assert.True(CType(k.Clipboard, IPACTwareProjectInt).AddProjectNode(dev))
                Assert.True(p.AddProjectNode(Id(modem), Id(k.SelectedClipboardNode), "", "R"))
                ' The paste lands below the modem's channel, after the original, as its second
                ' child.
                Dim copy = loop1.Childs.Item(2)
                Assert.NotEqual(Id(dev), Id(copy))
                Assert.Equal(Dump(dev), Dump(copy))
                ' Ids differ both on the copy and on its first child, while the dumps match: the
                ' paste renews ids through the whole subtree.
                Assert.NotEqual(Id(dev.Childs.Item(1)), Id(copy.Childs.Item(1)))
            End Sub)
    End Sub

    <Fact>
    Public Sub TagMoveAndExchangeKeepTheDeviceBelowAChannel()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Dim modem2 = Add(Nothing, "Modem")
                Dim dev = Add(modem, "Temperature")
                ' The tag is set first so that the expected caption after the move and the
                ' exchange still carries "TT-101".
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-101"))
                Assert.True(p.MoveProjectNode(Id(dev), Id(modem2.Childs.Item(1))))
                Assert.False(p.MoveProjectNode(Id(dev), "")) ' a HART device needs a HART channel
                Dim pressure = CatalogueNodes().First(Function(c) c.Name.Contains("Pressure"))
                ' The device is exchanged for the Pressure catalogue entry. The tag and the
                ' position below modem2's channel are expected to survive.
                Assert.True(CType(p, IPACTwareProject4).ExchangeProjectNode(Id(dev), Id(pressure), "X"))
                ' Until gives False on timeout without failing; a timeout then shows up in the
                ' Assert.Equal below.
                Until(Function() Dump(modem2).Contains("Pressure")) ' the exchange ends on later events
                Assert.Equal("StandIn HART Modem(HART loop) StandIn HART Modem(HART loop(<1,TT-101>[HART loop] StandIn Pressure Transmitter))", Dump(modem) & " " & Dump(modem2))
            End Sub)
    End Sub

    <Fact>
    Public Sub RemovedModemTakesTheDevicesBelowItsChannelAlong()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Add(modem, "Pressure")
                Add(modem, "Temperature")
                ' Removing the modem takes its channel and both devices along, so the project ends
                ' with no nodes.
                Assert.True(p.RemoveProjectNode(Id(modem), "R"))
                Assert.Empty(Nodes())
            End Sub)
    End Sub

    ''' <summary>The progress window closed while the second device goes, and "stop" (No) answered: the removal reports failure.</summary>
    <Fact>
    Public Sub RemovalStoppedMidwayReportsFailure()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Add(modem, "Pressure")
                Add(modem, "Temperature")
                Dim asked = 0
                Dim sink As New PWFake
                sink.Calls("get_id") = Function(a) "{STOPPER}"
                ' Called once for each node the removal asks about. On the second call the last
                ' frame window (the progress window) is closed.
                sink.Calls("RemoveProjectNodeValid") = Function(a)
                                                           asked += 1
                                                           If asked = 2 Then Application.OpenForms.OfType(Of PWPO.frmWindow).Last.Close()
                                                           Return True
                                                       End Function
                ' This handler runs after the harness's own one, which records the message and
                ' answers Yes. On the first message Msgs.Count is already 1, so the answer becomes
                ' No.
                AddHandler F.ShowMessageBoxAllowed, Sub(s, e) If Msgs.Count = 1 Then e.MessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_NO
                P.AddEventSink(CType(sink.Proxy, IPACTwareProjectEvents))
                ' The removal is stopped and reports False, and nodes remain. reportsExpected
                ' keeps Run from failing on the recorded message.
                Assert.False(P.RemoveProjectNode(Id(modem), "R"))
                Assert.Contains("übrigen", Msgs(0))
                Assert.NotEmpty(Nodes())
            End Sub, reportsExpected:=True)
    End Sub

    <Fact>
    Public Sub SavedProjectComesBackAfterARestartWithTagsAndTheDtmsData()
        ' A fresh temporary file name, deleted once both runs are done.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4")
        Dim saved = ""
        Dim upper = "name=""UpperRange"" value="""
        ' Each Run is a full program start on an emptied registry, so the second start knows only
        ' what the file stored.
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Dim dev = Add(modem, "Temperature")
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-101"))
                Dim dtm = CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter)
                ' The DTM's FDT parameter text has UpperRange changed from 100 to 250. The object
                ' pointer is released right after.
                Assert.True(dtm.SetParameters("FDT", dtm.GetParameters("FDT").Replace(upper & "100""", upper & "250""")))
                dev.ReleaseObjectPointer()
                saved = Dump(modem)
                Assert.True(CType(k, IPACTwareAction).SaveProject(file))
            End Sub)
        Run(Sub()
                Assert.True(CType(k, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                ' The modem is the only node without parents. The device is the first child of the
                ' modem's first channel.
                Dim modem = Nodes().Single(Function(n) n.Parents.Count = 0)
                Dim dev = modem.Childs.Item(1).Childs.Item(1)
                Assert.Equal(saved, Dump(modem))
                Assert.Equal("TT-101", dev.Tagname)
                Assert.Contains(upper & "250""", CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter).GetParameters("FDT"))
                dev.ReleaseObjectPointer()
            End Sub)
        IO.File.Delete(file)
    End Sub

    ''' <summary>The DTM's storage state drives the project's changed mark: stored data (open) leaves it, unstored (edit) sets it.</summary>
    <Fact>
    Public Sub EditMarksTheProjectChangedOpenDoesNot()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4")
        Run(Sub()
                Dim dev = Add(Add(Nothing, "Modem"), "Temperature")
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-101"))
                Assert.True(CType(K, IPACTwareAction).SaveProject(file))
                Assert.True(CType(K, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                dev = Nodes().Single(Function(n) n.Tagname = "TT-101")
                ' After opening stored data, Changed must stay False for a whole second. Until
                ' then returns False.
                Assert.False(Until(Function() P.Changed, 1))
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-102"))
                ' A new tag leaves the device's data unstored, and Changed must turn True within
                ' WaitFor's 10 s.
                WaitFor(Function() P.Changed)
            End Sub)
        IO.File.Delete(file)
    End Sub
End Class
