Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>Devices in the project (issue 12) through the real frame, kernel, device object and the stand-in DTMs.</summary>
<Collection("PWUtil4 globals")>
Public Class ProjectJobTests
    Private Const REG As String = "Software\PACTware\PACTware 4.0\"
    Private ReadOnly Msgs As New List(Of String)
    Private f As PWPO.frmMain, k As IPACTwareKernel, p As IPACTwareProject

    ''' <summary>The program's Main on a fresh registry with the stand-ins registered; logs in, runs script (message boxes answered Yes, they and error reports noted), exits.</summary>
    Private Sub Run(script As Action)
        Registry.LocalMachine.DeleteSubKeyTree(REG, False)
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInDtms.exe")).GetType("StandInDtms.Installer").GetMethod("Register").Invoke(Nothing, Nothing)
        Dim failure As Exception = Nothing, started As Boolean, tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each w In Application.OpenForms.Cast(Of Form).ToArray()
                                    Dim login = w.Controls.OfType(Of PWUA.ctrlUserLogin).FirstOrDefault
                                    If login IsNot Nothing Then
                                        PWUtil4.clsComboBox.SetComboItemData(login.cmbUser, 4, -1)
                                        login.btOk.PerformClick()
                                    ElseIf w.Visible AndAlso w.Controls.OfType(Of PWErrorMsg.ctrlErrorMsg).Any Then ' an error report: noted and closed
                                        Msgs.Add(String.Join(" ", w.Controls(0).Controls.Cast(Of Control).Select(Function(c) c.Text))) : w.Close()
                                    ElseIf w.Visible AndAlso w.Controls.OfType(Of PWBO.ctrlChanged).Any Then ' exit after a failure: not saved
                                        w.Controls(0).Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = "Nein").PerformClick()
                                    ElseIf TypeOf w Is PWPO.frmMain AndAlso w.Visible AndAlso Not started Then
                                        started = True : f = CType(w, PWPO.frmMain) : k = f.PACTwareKernel : p = k.Project
                                        AddHandler CType(f, IPACTwareUIKernel).ShowMessageBoxAllowed, Sub(s, e)
                                                                                                          Msgs.Add(e.Message) : e.Handled = True : e.MessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_YES
                                                                                                      End Sub
                                        f.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                If k.Catalogue.Count < 3 Then Scan()
                                                                                script()
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            CType(k, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO)
                                                                            f.Close()
                                                                        End Sub))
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
        Assert.Empty(Msgs)
    End Sub

    Private Sub Scan()
        Dim old = k.Catalogue, t = Date.Now.AddSeconds(30)
        CType(k, IPACTwareAction).ScanDeviceCatalogue()
        While k.Catalogue Is old AndAlso Date.Now < t
            Application.DoEvents()
        End While
    End Sub

    Private Shared Function Id(n As Object) As String
        Return CType(n, IPACTwareDescriptor).id
    End Function

    ''' <summary>Adds the catalogue's device whose name holds name below parent (as the frame's Device/Add does); returns the new device node.</summary>
    Private Function Add(parent As IPACTwareProjectNode, name As String) As IPACTwareProjectNode
        Dim cat = Enumerable.Range(1, k.Catalogue.Count).Select(Function(i) k.Catalogue.Item(i)).First(Function(c) c.Name.Contains(name))
        Dim before = Nodes().Select(AddressOf Id).ToList
        Assert.True(p.AddProjectNode(If(parent Is Nothing, "", Id(parent)), "", Id(cat), PWUtil4.clsGuid.GetGuid))
        Return Nodes().Single(Function(n) Not before.Contains(Id(n)) AndAlso n.CatalogueObject Is cat)
    End Function

    Private Function Nodes() As IEnumerable(Of IPACTwareProjectNode)
        Return Enumerable.Range(1, p.Collection.Count).Select(Function(i) p.Collection.Item(i))
    End Function

    ''' <summary>caption(children) of a node's subtree.</summary>
    Private Shared Function Dump(n As IPACTwareProjectNode) As String
        Dim c = Enumerable.Range(1, n.Childs.Count).Select(Function(i) Dump(n.Childs.Item(i)))
        Return n.Caption & If(n.Childs.Count = 0, "", "(" & String.Join(";", c) & ")")
    End Function

    <Fact>
    Public Sub DeviceAddedOnTheModemGoesBelowItsChannelWithItsOwnChannels()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem")
                Add(modem, "Temperature")
                Assert.Equal("StandIn HART Modem(HART loop(<1>[HART loop] StandIn Temperature Transmitter(Sensor 1;Sensor 2)))", Dump(modem))
            End Sub)
    End Sub

    <Fact>
    Public Sub DeviceAddedOnAModemWithTwoFittingChannelsGoesWhereTheUserChooses()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem"), loop1 = modem.Childs.Item(1) ' a second HART channel node, as a project holds it
                Dim data = CType(loop1, IPACTwarePersistentData).GetData().Replace(Id(loop1), PWUtil4.clsGuid.GetGuid).Replace(">HART loop<", ">HART loop 2<")
                Assert.True(CType(modem.CatalogueObject.DeviceObject, IPACTwareDeviceInt).CreateNodeFromBlob(CType(modem, IPACTwareDescriptor), data))
                Dim asked = "", tm As New Timer With {.Interval = 50, .Enabled = True}
                AddHandler tm.Tick, Sub()
                                        Dim sel = Application.OpenForms.Cast(Of Form).SelectMany(Function(w) w.Controls.OfType(Of PWDO_FDT12.ctrlChannelSelection)).FirstOrDefault
                                        If sel Is Nothing Then Return
                                        Dim lv = sel.Controls.OfType(Of ListView).Single
                                        asked = String.Join(";", lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                                        tm.Stop() : lv.Items(0).Selected = False : lv.Items(1).Selected = True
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
                Dim modem = Add(Nothing, "Modem"), dev = Add(modem, "Temperature"), loop1 = modem.Childs.Item(1)
                Assert.True(CType(k.Clipboard, IPACTwareProjectInt).AddProjectNode(dev))
                Assert.True(p.AddProjectNode(Id(modem), Id(k.SelectedClipboardNode), "", "R"))
                Dim copy = loop1.Childs.Item(2)
                Assert.NotEqual(Id(dev), Id(copy))
                Assert.Equal(Dump(dev), Dump(copy))
                Assert.NotEqual(Id(dev.Childs.Item(1)), Id(copy.Childs.Item(1)))
            End Sub)
    End Sub

    <Fact>
    Public Sub TagMoveAndExchangeKeepTheDeviceBelowAChannel()
        Run(Sub()
                Dim modem = Add(Nothing, "Modem"), modem2 = Add(Nothing, "Modem"), dev = Add(modem, "Temperature")
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-101"))
                Assert.True(p.MoveProjectNode(Id(dev), Id(modem2.Childs.Item(1))))
                Assert.False(p.MoveProjectNode(Id(dev), "")) ' a HART device needs a HART channel
                Dim pressure = Enumerable.Range(1, k.Catalogue.Count).Select(Function(i) k.Catalogue.Item(i)).First(Function(c) c.Name.Contains("Pressure"))
                Assert.True(CType(p, IPACTwareProject4).ExchangeProjectNode(Id(dev), Id(pressure), "X"))
                Dim t = Date.Now.AddSeconds(10)
                While Not Dump(modem2).Contains("Pressure") AndAlso Date.Now < t ' the exchange ends on later events
                    Application.DoEvents()
                End While
                Assert.Equal("StandIn HART Modem(HART loop) StandIn HART Modem(HART loop(<1,TT-101>[HART loop] StandIn Pressure Transmitter))", Dump(modem) & " " & Dump(modem2))
            End Sub)
    End Sub

    <Fact>
    Public Sub SavedProjectComesBackAfterARestartWithTagsAndTheDtmsData()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4"), saved = "", upper = "name=""UpperRange"" value="""
        Run(Sub()
                Dim modem = Add(Nothing, "Modem"), dev = Add(modem, "Temperature")
                Assert.True(CType(dev, IPACTwareProjectNode3).SetTagname("TT-101"))
                Dim dtm = CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter)
                Assert.True(dtm.SetParameters("FDT", dtm.GetParameters("FDT").Replace(upper & "100""", upper & "250""")))
                dev.ReleaseObjectPointer()
                saved = Dump(modem)
                Assert.True(CType(k, IPACTwareAction).SaveProject(file))
            End Sub)
        Run(Sub()
                Assert.True(CType(k, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                Dim modem = Nodes().Single(Function(n) n.Parents.Count = 0), dev = modem.Childs.Item(1).Childs.Item(1)
                Assert.Equal(saved, Dump(modem))
                Assert.Equal("TT-101", dev.Tagname)
                Assert.Contains(upper & "250""", CType(dev.GetObjectPointer(), Jigfdt.Fdt100.IDtmParameter).GetParameters("FDT"))
                dev.ReleaseObjectPointer()
            End Sub)
        IO.File.Delete(file)
    End Sub
End Class
