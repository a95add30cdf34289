Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The frame (PWPO): started through its own Main with the real kernel, or as a bare main form.</summary>
<Collection("PWUtil4 globals")>
Public Class PWPOTests
    Inherits ProgramHarness

    ''' <summary>Exit here goes the user's way: a changed project makes it ask to save (answered from Answers).</summary>
    Public Sub New()
        ExitUnsaved = False
    End Sub

    ''' <summary>The file name the save dialog is answered with (Nothing: the dialog is unexpected).</summary>
    Private m_SaveAs As String

    ''' <summary>Windows of the frame stay; the save dialog is answered with m_SaveAs; any other window is unexpected (noted, closed).</summary>
    Protected Overrides Function Unexpected(w As Form) As Boolean
        ' The save dialog is answered only while a name is pending; clearing m_SaveAs before the
        ' click means a second "Save As" window falls through to the check below.
        If m_SaveAs IsNot Nothing AndAlso w.Text = "Save As" Then
            ' The only drop-down style combo box is taken as the file name field; Single throws if
            ' there are none or several, so a changed dialog layout fails instead of typing into
            ' the wrong box.
            w.Controls.OfType(Of ComboBox).Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = m_SaveAs
            m_SaveAs = Nothing
            w.Controls.OfType(Of Button).Single(Function(b) b.Text = "Save").PerformClick()
            Return False
        End If
        ' A window that is not a frmWindow always counts as unexpected; for a frmWindow the base
        ' class decides.
        Return Not TypeOf w Is PWPO.frmWindow OrElse MyBase.Unexpected(w)
    End Function

    Private Shared Function Dump(nodes As TreeNodeCollection) As String
        ' Recursive: siblings are joined with ";" and children follow in parentheses, so root
        ' "Anlage" with child A holding D and B, and B holding C, gives "Anlage(A(D;B(C)))".
        Return String.Join(";", nodes.Cast(Of TreeNode).Select(Function(t) t.Text & If(t.Nodes.Count = 0, "", "(" & Dump(t.Nodes) & ")")))
    End Function

    <Fact>
    Public Sub StartLogsInShowsTheMainWindowWithTheAddinsAndExitEnds()
        ' Both are captured outside Run so that the checks after it can see the form was disposed.
        Dim kernel As IPACTwareKernel = Nothing
        Dim main As Form = Nothing
        Run(Sub()
                main = f
                kernel = CType(f, IPACTwareUIKernel).PACTwareKernel
                Assert.Equal(PACTwareEnumUserRole.ID_USER_ADMINISTRATOR, kernel.UserRole)
                Assert.Equal(0, kernel.Project.Collection.Count)
                Assert.NotNull(CType(f, IPACTwareAddinCollection).Item("{d9a8e21a-4043-49a9-86bc-2f14fbb2ea4d}"))
                ' The PATH value must be the base directory with exactly one trailing "/": TrimEnd
                ' drops any "/" and one is appended.
                Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/", PWUtil4.clsRegistry.GetRegValue(Registry.LocalMachine, REG, "", "PATH", ""))
            End Sub)
        ' Seen holds only "login", so exiting the unchanged project recorded no save question.
        Assert.Equal({"login"}, Seen)
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub ShowWindowOpensThePartsControlAndItemFindsTheWindowByIdInAnyCase()
        Run(Sub()
                Dim ui = CType(f, IPACTwareUIKernel)
                Dim col = CType(f, IPACTwareWindowCollection)
                ' The same add-in id as in the test above, partly in upper case.
                Dim addin = CType(f, IPACTwareAddinCollection).Item("{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}")
                Dim id = ui.ShowWindow(addin, PACTwareEnumUserinterfaceType.PW_FRM_ABOUT, "")
                ' The window is looked up by the lower-case form of the returned id, so Item must
                ' match ids regardless of case.
                Dim w = col.Item(id.ToLower)
                Assert.IsType(Of PWErrorMsg.ctrlAbout)(CType(w, Form).Controls(0))
                Assert.Same(addin, w.Source)
                ' Item also takes a 1-based index; this is the only window open.
                Assert.Same(w, col.Item(1))
                Assert.Null(col.Item("{00000000-0000-0000-0000-000000000000}"))
                Assert.True(w.Unload())
                ' After Unload, the window is no longer in the collection.
                Assert.Equal(0, col.Count)
            End Sub)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub StartAsyncActionRunsTheProvidersUntilOneFailsAndReportsTheEndOnce(secondOk As Boolean)
        Dim log As New List(Of String)
        Dim col As New PWFake
        Dim sink As New PWFake
        Dim providers As New List(Of Object)
        Using f As New PWPO.frmMain
            ' Each provider logs its start, then reports its end at once inside StartAction; the
            ' result is False only for provider 2, and only when secondOk is False.
            For i = 1 To 3
                Dim p As New PWFake
                ' This is a copy of the loop variable, so each closure logs its own provider
                ' number.
                Dim n = i
                p.Calls("StartAction") = Function(a)
                                             log.Add("start " & n & " " & CStr(a(0)))
                                             CType(a(1), IPACTwareAsyncActionEvents).OnEndAction(CStr(a(0)), n <> 2 OrElse secondOk)
                                             Return True
                                         End Function
                providers.Add(p.Proxy)
            Next
            col.Calls("get_Count") = Function(a) 3
            ' The collection is 1-based: Item(1) returns providers(0).
            col.Calls("Item") = Function(a) providers(CInt(a(0)) - 1)
            ' The sink logs the action id and the overall result; it is registered before
            ' StartAsyncAction so it sees the end.
            sink.Calls("OnStartAsyncAction") = Function(a) Add(log, "end " & CStr(a(0)) & " " & CStr(a(1)))
            Assert.True(CType(f, IPACTwareUIKernel3).AddEventSink3(CType(sink.Proxy, IPACTwareUIKernelEvents3)))
            Assert.True(CType(f, IPACTwareUIKernel3).StartAsyncAction("R1", "Load", CType(col.Proxy, IPACTwareAsyncActionProviderCollection)))
        End Using
        ' Trace for secondOk False: provider 2 reports False, provider 3 never starts, and the end
        ' is reported once with False.
        Assert.Equal(If(secondOk, {"start 1 R1", "start 2 R1", "start 3 R1", "end R1 True"}, {"start 1 R1", "start 2 R1", "end R1 False"}), log)
    End Sub

    ''' <summary>
    ''' Adapts List.Add to the Func(Of Object(), Object) shape of a fake call by returning Nothing;
    ''' calls to the harness's own Add are written as MyBase.Add.
    ''' </summary>
    Private Shared Overloads Function Add(l As List(Of String), s As String) As Object
        l.Add(s)
        Return Nothing
    End Function

    <Fact>
    Public Sub ShowMessageBoxReturnsTheAnswerOfAHandlerThatHandlesIt()
        Dim asked As String = ""
        Using f As New PWPO.frmMain
            AddHandler f.ShowMessageBoxAllowed, Sub(s, e)
                                                   ' Typ is logged as a number; &H24 is 36.
                                                   asked = e.Title & ": " & e.Message & " " & CInt(e.Typ)
                                                   e.Handled = True
                                                   ' Setting Handled and MessageReturn makes
                                                   ' ShowMessageBox return this answer instead of
                                                   ' showing a box.
                                                   e.MessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_NO
                                               End Sub
            Assert.Equal(PACTwareEnumMessageReturn.ID_MSGRC_NO, f.ShowMessageBox(Nothing, "Save?", "Q", CType(&H24, PACTwareEnumMessageTypes)))
        End Using
        Assert.Equal("Q: Save? 36", asked)
    End Sub

    <Fact>
    Public Sub ExitAsksToSaveAChangedProjectAndCancelKeepsTheProgram()
        Dim stillOpen As Boolean
        ' The German answer to the save question; it cancels the exit.
        Answers.Enqueue("Abbrechen")
        Run(Sub()
                ' A new plant node marks the project as changed, so Close asks whether to save.
                CType(f.PACTwareKernel, IPACTwareKernel3).Plant.AddPlantNode(Nothing, Nothing, "A", Nothing, Nothing, "")
                f.Close()
                ' This is read inside Run, right after the Close was cancelled.
                stillOpen = f.Visible AndAlso Not f.IsDisposed
            End Sub)
        Assert.True(stillOpen)
        Assert.Equal({"login", "changed", "changed"}, Seen)
    End Sub

    <Fact>
    Public Sub LanguageMenuSwitchesTheMenusAndTheSaveQuestionToEnglishAndBack()
        ' The answer is in English because the save question is asked only after switching to
        ' English.
        Answers.Enqueue("No")
        Run(Sub()
                Dim menus = f.MainMenuStrip.Items.Cast(Of ToolStripMenuItem)
                Dim language = menus.Single(Function(m) m.Text = "&Sprache")
                Dim pick = Sub(name As String) language.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = name).PerformClick()
                ' The project tree is the first tree view not named "Plant".
                Dim projectTree = All(f).OfType(Of TreeView).First(Function(t) t.Name <> "Plant")
                pick("English")
                ' DoEvents lets the language switch reach the menus and the tree before they are
                ' read.
                Application.DoEvents()
                ' CObj lets the Integer language number sit in one Object array with the texts.
                Assert.Equal({"&File", "&Language", "Project", 1033}, {menus.First.Text, language.Text, projectTree.Nodes(0).Text, CObj(f.PACTwareKernel.Language)})
                CType(f.PACTwareKernel, IPACTwareKernel3).Plant.AddPlantNode(Nothing, Nothing, "A", Nothing, Nothing, "")
                ' The changed project makes NewProject ask; the queued "No" discards the change,
                ' and NewProject still returns True.
                Assert.True(CType(f.PACTwareKernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK)) ' answered "No"
                pick("Deutsch")
                Application.DoEvents()
                Assert.Equal({"&Datei", "&Sprache", "Projekt", 1031}, {menus.First.Text, language.Text, projectTree.Nodes(0).Text, CObj(f.PACTwareKernel.Language)})
            End Sub)
        Assert.Equal({"login", "changed"}, Seen)
    End Sub

    <Fact>
    Public Sub ChannelsStartHiddenInTheProjectTreeAndTheDeviceMenuShowsAndHidesThem()
        Run(Sub()
                ' The catalogue is scanned only if it holds fewer than three entries.
                If f.PACTwareKernel.Catalogue.Count < 3 Then Scan()
                ' A Modem at top level with a Temperature device under it.
                Dim dev = MyBase.Add(MyBase.Add(Nothing, "Modem"), "Temperature")
                Dim tree = All(f).OfType(Of TreeView).First(Function(t) t.Name <> "Plant")
                Dim pick = Function() As String ' the device menu's show/hide channels item, as a click on it runs it
                               Dim m = CType(dev, IPACTwareProjectNodeInt).GetMenu(PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN)
                               ' Exactly one device menu item must have type info ending in
                               ' "CHANNEL####"; Single fails otherwise.
                               Dim it = Enumerable.Range(1, m.Count).Select(Function(i) m.Item(i)).Single(Function(i) i.UiTypInfo.EndsWith("CHANNEL####"))
                               ' Running that item toggles the channel nodes and opens no window,
                               ' so ShowWindow returns an empty id.
                               Assert.Equal("", f.ShowWindow(CType(dev, IPACTwareDescriptor), it.UiTyp, it.UiTypInfo))
                               Application.DoEvents()
                               Return Dump(tree.Nodes)
                           End Function
                Application.DoEvents()
                Assert.Equal("Projekt(StandIn HART Modem(<1>[HART loop] StandIn Temperature Transmitter))", Dump(tree.Nodes))
                ' The first run shows Sensor 1 and Sensor 2 under the transmitter; the second run
                ' hides them again.
                Assert.Equal("Projekt(StandIn HART Modem(<1>[HART loop] StandIn Temperature Transmitter(Sensor 1;Sensor 2)))", pick())
                Assert.Equal("Projekt(StandIn HART Modem(<1>[HART loop] StandIn Temperature Transmitter))", pick())
                ' Col is empty afterwards.
                Assert.Equal(0, Col.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub PlantTreeFollowsThePlantEventsAndComesBackWithTheProject()
        ' A unique name in the temp folder, so runs do not collide.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4")
        Run(Sub()
                Dim k3 = CType(f.PACTwareKernel, IPACTwareKernel3)
                Dim pl = k3.Plant
                Dim act = CType(f.PACTwareKernel, IPACTwareAction)
                Dim tree = CType(f.Controls.Find("Plant", True).Single, TreeView)
                ' Adds a plant node and returns the last item of the collection; this relies on
                ' new nodes being appended.
                Dim node = Function(parent As IPACTwarePlantNode3, previous As IPACTwarePlantNode3, caption As String) As IPACTwarePlantNode3
                               Assert.True(pl.AddPlantNode(parent, previous, caption, Nothing, Nothing, ""))
                               Return pl.Collection.Item(pl.Collection.Count)
                           End Function
                Dim a = node(Nothing, Nothing, "A")
                Dim b = node(a, Nothing, "B")
                Dim c = node(b, Nothing, "C")
                ' D is placed at top level after A.
                Dim d = node(Nothing, a, "D")
                ' The tree that follows shows D as the first child of A, ahead of B.
                Assert.True(CBool(pl.MovePlantNode(a, Nothing, d, "")))
                Application.DoEvents()
                Assert.Equal("Anlage(A(D;B(C)))", Dump(tree.Nodes))
                ' The path Anlage, A, B (index 1), C selects C, and the kernel's SelectedPlantNode
                ' follows the tree selection.
                tree.SelectedNode = tree.Nodes(0).Nodes(0).Nodes(1).Nodes(0)
                Assert.Same(c, k3.SelectedPlantNode)
                Assert.True(act.SaveProject(file))
                ' A new project without saving shrinks the plant tree to its root.
                Assert.True(act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO))
                Application.DoEvents()
                Assert.Equal("Anlage", Dump(tree.Nodes))
                Assert.True(act.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                Application.DoEvents()
                ' Reopening the saved file restores the same structure.
                Assert.Equal("Anlage(A(D;B(C)))", Dump(tree.Nodes))
            End Sub)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SaveOnAnUnnamedProjectAsksForTheFileNameAndTheProjectComesBackFromIt()
        ' No extension; the save adds ".PW4", as the title check below shows.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Run(Sub()
                If f.PACTwareKernel.Catalogue.Count < 3 Then Scan()
                MyBase.Add(MyBase.Add(Nothing, "Modem"), "Pressure")
                Application.DoEvents()
                Dim tree = All(f).OfType(Of TreeView).First(Function(t) t.Name <> "Plant")
                ' The children of the project node before saving, for comparison after reopening.
                Dim saved = Dump(tree.Nodes(0).Nodes)
                Dim fileMenu = f.MainMenuStrip.Items.Cast(Of ToolStripMenuItem).First
                ' Arms Unexpected to answer the save dialog that the unnamed project opens.
                m_SaveAs = file
                ' "&Speichern" is the Save entry of the German File menu.
                fileMenu.DropDownItems.Cast(Of ToolStripItem).Single(Function(i) i.Text = "&Speichern").PerformClick()
                Application.DoEvents()
                ' The window title becomes the full path with the added extension.
                Assert.Equal(file & ".PW4", f.Text)
                Dim act = CType(f.PACTwareKernel, IPACTwareAction)
                ' Nothing changed since the save, so ID_SAVE_ASK raises no question; Seen ends
                ' with only "login".
                Assert.True(act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
                Assert.True(act.OpenProject(file & ".PW4", PACTwareEnumSaveMode.ID_SAVE_NO))
                Application.DoEvents()
                Assert.Equal(saved, Dump(tree.Nodes(0).Nodes))
            End Sub)
        Assert.Equal({"login"}, Seen)
        IO.File.Delete(file & ".PW4")
    End Sub
    <Fact>
    Public Sub AChangedProjectGetsItsSafeCopyOnTheTimerAndSaveAndExitRemoveIt()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Dim file = IO.Path.Combine(folder, "plant.PW4")
        ' The safe copy sits next to the project file, named with a "~$" prefix.
        Dim copy = IO.Path.Combine(folder, "~$plant.PW4")
        ' The timer handler is private; reflection calls it directly instead of waiting for the
        ' timer.
        Dim tick = GetType(PWPO.frmMain).GetMethod("m_SafeCopyTimer_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        IO.Directory.CreateDirectory(folder)
        Run(Sub()
                Dim pl = CType(f.PACTwareKernel, IPACTwareKernel3).Plant
                Dim act = CType(f.PACTwareKernel, IPACTwareAction)
                ' Saving first gives the project a file name, so the copy has a folder and a name
                ' to follow.
                Assert.True(act.SaveProject(file))
                pl.AddPlantNode(Nothing, Nothing, "A", Nothing, Nothing, "")
                tick.Invoke(f, {f, EventArgs.Empty})
                ' After a tick with an unsaved change, the copy exists, the project is still
                ' marked changed and its name is unchanged.
                Assert.True(IO.File.Exists(copy) AndAlso pl.Changed AndAlso p.Name = file)
                Assert.True(act.SaveProject(file))
                ' Saving removes the copy.
                Assert.False(IO.File.Exists(copy))
                pl.AddPlantNode(Nothing, Nothing, "B", Nothing, Nothing, "")
                tick.Invoke(f, {f, EventArgs.Empty})
                Assert.True(IO.File.Exists(copy))
            End Sub) ' exit asks to save; "Nein" discards the change
        Assert.False(IO.File.Exists(copy))
        IO.Directory.Delete(folder, True)
    End Sub
End Class
