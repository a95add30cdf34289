Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The frame (PWPO): started through its own Main with the real kernel, or as a bare main form.</summary>
<Collection("PWUtil4 globals")>
Public Class PWPOTests
    Private Const REG As String = "Software\PACTware\PACTware 4.0\"
    Private ReadOnly Answers As New Queue(Of String), Seen As New List(Of String)

    ''' <summary>
    ''' Runs the program's Main on a registry the frame seeds itself. A timer logs the administrator in, answers
    ''' "save changes?" from Answers and notes (and closes) any other dialog; once the main window shows, script
    ''' runs, then the main window is closed (exit). The seeded settings are removed afterwards.
    ''' </summary>
    Private Sub Run(script As Action(Of PWPO.frmMain))
        Registry.LocalMachine.DeleteSubKeyTree(REG, False)
        Dim failure As Exception = Nothing, started As Boolean, tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f In Application.OpenForms.Cast(Of Form).ToArray()
                                    Dim login = f.Controls.OfType(Of PWUA.ctrlUserLogin).FirstOrDefault, changed = f.Controls.OfType(Of PWBO.ctrlChanged).FirstOrDefault
                                    If login IsNot Nothing Then
                                        Seen.Add("login")
                                        PWUtil4.clsComboBox.SetComboItemData(login.cmbUser, 4, -1)
                                        login.btOk.PerformClick()
                                    ElseIf changed IsNot Nothing Then
                                        Seen.Add("changed")
                                        Dim a = If(Answers.Count > 0, Answers.Dequeue, "Nein")
                                        changed.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = a).PerformClick()
                                    ElseIf TypeOf f Is PWPO.frmMain AndAlso f.Visible AndAlso Not started Then
                                        started = True
                                        f.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                script(CType(f, PWPO.frmMain))
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            f.Close()
                                                                        End Sub))
                                    ElseIf Not TypeOf f Is PWPO.frmMain AndAlso Not TypeOf f Is PWPO.Wnd AndAlso f.Visible Then
                                        Seen.Add("unexpected " & f.Text & ": " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                        f.Close()
                                    End If
                                Next
                            End Sub
        tm.Start()
        Try
            Reflection.Assembly.Load("PWPO").EntryPoint.Invoke(Nothing, Nothing)
        Finally
            tm.Dispose()
            Registry.LocalMachine.DeleteSubKeyTree(REG, False) ' other tests register their own parts
        End Try
        If failure IsNot Nothing Then Throw failure
        Assert.True(started)
        Assert.Empty(Seen.Where(Function(s) s.StartsWith("unexpected")))
    End Sub

    Private Shared Function Dump(nodes As TreeNodeCollection) As String
        Return String.Join(";", nodes.Cast(Of TreeNode).Select(Function(t) t.Text & If(t.Nodes.Count = 0, "", "(" & Dump(t.Nodes) & ")")))
    End Function

    <Fact>
    Public Sub StartLogsInShowsTheMainWindowWithTheAddinsAndExitEnds()
        Dim kernel As IPACTwareKernel = Nothing, main As Form = Nothing
        Run(Sub(f)
                main = f
                kernel = CType(f, IPACTwareUIKernel).PACTwareKernel
                Assert.Equal(PACTwareEnumUserRole.ID_USER_ADMINISTRATOR, kernel.UserRole)
                Assert.Equal(0, kernel.Project.Collection.Count)
                Assert.NotNull(CType(f, IPACTwareAddinCollection).Item("{d9a8e21a-4043-49a9-86bc-2f14fbb2ea4d}"))
                Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/", PWUtil4.clsRegistry.GetRegValue(Registry.LocalMachine, REG, "", "PATH", ""))
            End Sub)
        Assert.Equal({"login"}, Seen)
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub ShowWindowOpensThePartsControlAndItemFindsTheWindowByIdInAnyCase()
        Run(Sub(f)
                Dim ui = CType(f, IPACTwareUIKernel), col = CType(f, IPACTwareWindowCollection)
                Dim addin = CType(f, IPACTwareAddinCollection).Item("{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}")
                Dim id = ui.ShowWindow(addin, PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
                Dim w = col.Item(id.ToLower)
                Assert.IsType(Of PWErrorMsg.ctrlAbout)(CType(w, Form).Controls(0))
                Assert.Same(addin, w.Source)
                Assert.Same(w, col.Item(1))
                Assert.Null(col.Item("{00000000-0000-0000-0000-000000000000}"))
                Assert.True(w.Unload())
                Assert.Equal(0, col.Count)
            End Sub)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub StartAsyncActionRunsTheProvidersUntilOneFailsAndReportsTheEndOnce(secondOk As Boolean)
        Dim log As New List(Of String), col As New PWFake, sink As New PWFake, providers As New List(Of Object)
        Using f As New PWPO.frmMain
            For i = 1 To 3
                Dim p As New PWFake, n = i
                p.Calls("StartAction") = Function(a)
                                             log.Add("start " & n & " " & CStr(a(0)))
                                             CType(a(1), IPACTwareAsyncActionEvents).OnEndAction(CStr(a(0)), n <> 2 OrElse secondOk)
                                             Return True
                                         End Function
                providers.Add(p.Proxy)
            Next
            col.Calls("get_Count") = Function(a) 3
            col.Calls("Item") = Function(a) providers(CInt(a(0)) - 1)
            sink.Calls("OnStartAsyncAction") = Function(a) Add(log, "end " & CStr(a(0)) & " " & CStr(a(1)))
            Assert.True(CType(f, IPACTwareUIKernel3).AddEventSink3(CType(sink.Proxy, IPACTwareUIKernelEvents3)))
            Assert.True(CType(f, IPACTwareUIKernel3).StartAsyncAction("R1", "Load", CType(col.Proxy, IPACTwareAsyncActionProviderCollection)))
        End Using
        Assert.Equal(If(secondOk, {"start 1 R1", "start 2 R1", "start 3 R1", "end R1 True"}, {"start 1 R1", "start 2 R1", "end R1 False"}), log)
    End Sub

    Private Shared Function Add(l As List(Of String), s As String) As Object
        l.Add(s)
        Return Nothing
    End Function

    <Fact>
    Public Sub ShowMessageBoxReturnsTheAnswerOfAHandlerThatHandlesIt()
        Dim asked As String = ""
        Using f As New PWPO.frmMain
            AddHandler f.ShowMessageBoxAllowed, Sub(s, e)
                                                   asked = e.Title & ": " & e.Message & " " & CInt(e.Typ)
                                                   e.Handled = True
                                                   e.MessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_NO
                                               End Sub
            Assert.Equal(PACTwareEnumMessageReturn.ID_MSGRC_NO, f.ShowMessageBox(Nothing, "Save?", "Q", CType(&H24, PACTwareEnumMessageTypes)))
        End Using
        Assert.Equal("Q: Save? 36", asked)
    End Sub

    <Fact>
    Public Sub ExitAsksToSaveAChangedProjectAndCancelKeepsTheProgram()
        Dim stillOpen As Boolean
        Answers.Enqueue("Abbrechen")
        Run(Sub(f)
                CType(f.PACTwareKernel, IPACTwareKernel3).Plant.AddPlantNode(Nothing, Nothing, "A", Nothing, Nothing, "")
                f.Close()
                stillOpen = f.Visible AndAlso Not f.IsDisposed
            End Sub)
        Assert.True(stillOpen)
        Assert.Equal({"login", "changed", "changed"}, Seen)
    End Sub

    <Fact>
    Public Sub PlantTreeFollowsThePlantEventsAndComesBackWithTheProject()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4")
        Run(Sub(f)
                Dim k3 = CType(f.PACTwareKernel, IPACTwareKernel3), pl = k3.Plant, act = CType(f.PACTwareKernel, IPACTwareAction)
                Dim tree = CType(f.Controls.Find("Plant", True).Single, TreeView)
                Dim node = Function(parent As IPACTwarePlantNode3, previous As IPACTwarePlantNode3, caption As String) As IPACTwarePlantNode3
                               Assert.True(pl.AddPlantNode(parent, previous, caption, Nothing, Nothing, ""))
                               Return pl.Collection.Item(pl.Collection.Count)
                           End Function
                Dim a = node(Nothing, Nothing, "A"), b = node(a, Nothing, "B"), c = node(b, Nothing, "C"), d = node(Nothing, a, "D")
                Assert.True(CBool(pl.MovePlantNode(a, Nothing, d, "")))
                Application.DoEvents()
                Assert.Equal("Plant(A(D;B(C)))", Dump(tree.Nodes))
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(1).Nodes(0)
                Assert.Same(c, k3.SelectedPlantNode)
                Assert.True(act.SaveProject(file))
                Assert.True(act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO))
                Application.DoEvents()
                Assert.Equal("Plant", Dump(tree.Nodes))
                Assert.True(act.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                Application.DoEvents()
                Assert.Equal("Plant(A(D;B(C)))", Dump(tree.Nodes))
            End Sub)
        IO.File.Delete(file)
    End Sub
End Class
