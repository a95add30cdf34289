' Exercises device menus and device windows end to end, each test running its script through Run
' from ProgramHarness on the node Prepare builds. Items reads a node's menu of one type, Open
' picks an item by caption and opens its window through ShowWindow, and Ctl, DtmUi and Find search
' the controls of an open window. The tests check menu contents and enabled states, that a node
' gets one edit window at a time, that values applied in the DTM's user interface survive saving
' and reopening, that DTM requests reach the frame, and that the Properties comment is kept.
Imports System.Windows.Forms
Imports PWID
Imports Xunit

''' <summary>Device windows and menus, through the program's own frame, kernel and device object with the stand-in DTMs.</summary>
<Collection("PWUtil4 globals")>
Public Class DeviceWindowJobTests
    Inherits ProgramHarness
    Private Pt As IPACTwareProjectNode

    ''' <summary>Each script starts on a HART modem with a pressure transmitter.</summary>
    Protected Overrides Sub Prepare()
        ' Menu and child collections are 1-based: the transmitter is added under the modem's first
        ' child, so Pt is the transmitter's node.
        Pt = Add(Add(Nothing, "StandIn HART Modem").Childs.Item(1), "StandIn Pressure Transmitter")
    End Sub

    ''' <summary>Any modal window but a progress window (an error report, a message box) is noted and closed.</summary>
    Protected Overrides Function Unexpected(w As Form) As Boolean
        ' Progress windows are told apart by holding a ProgressBar, as frmWindow builds one when
        ' it has no part control.
        Return w.Modal AndAlso Not w.Controls.OfType(Of ProgressBar).Any
    End Function

    Private Shared Function Items(node As IPACTwareProjectNode, t As PACTwareEnumMenuTyp) As List(Of IPACTwareMenuItem)
        ' Menus are indexed from 1, so Range(1, Count) visits every item; an empty menu gives an
        ' empty list.
        Dim m = CType(node, IPACTwareProjectNodeInt).GetMenu(t)
        Return Enumerable.Range(1, m.Count).Select(Function(i) m.Item(i)).ToList
    End Function

    Private Function Open(node As IPACTwareProjectNode, caption As String, Optional t As PACTwareEnumMenuTyp = PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL) As String
        ' Single throws when no item or more than one item has this caption, so a misspelt caption
        ' fails the test here; the result is ShowWindow's id, or "" when no frame window opens.
        Dim it = Items(node, t).Single(Function(i) i.Caption = caption)
        Return F.ShowWindow(CType(node, IPACTwareDescriptor), it.UiTyp, it.UiTypInfo)
    End Function

    ''' <summary>The first control of type T in window id.</summary>
    Private Function Ctl(Of T As Control)(id As String) As T
        ' Searches every descendant of the window, not only its direct children; First throws when
        ' none is of type T.
        Return All(CType(Col.Item(id), Control)).OfType(Of T).First
    End Function

    ''' <summary>The stand-in DTM's user interface inside the frame's window id.</summary>
    Private Function DtmUi(id As String) As Control
        ' The DTM's user interface is matched by its full type name as a string.
        Return All(CType(Col.Item(id), Control)).First(Function(c) c.GetType.FullName = "StandInDtms.ParameterUi")
    End Function

    Private Shared Function Find(Of T As Control)(c As Control, text As String) As T
        ' FirstOrDefault gives Nothing when no control has the text, which lets tests wait for a
        ' control to appear.
        Return All(c).OfType(Of T).FirstOrDefault(Function(x) x.Text = text)
    End Function

    <Fact>
    Public Sub DeviceMenuFollowsTheDtmFunctionsNestedWithSeparatorsAndDisabledItems()
        Run(Sub()
                Dim main = Items(Pt, PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN)
                Dim more = Items(Pt, PACTwareEnumMenuTyp.ID_MENU_DEVICE_ADDITIONAL)
                ' Each item reads as caption, a space and Enabled, in menu order, so the online
                ' item must be present but disabled.
                Assert.Equal({"Offline &Parametrierung True", "Online &Parametrierung False"}, main.Select(Function(i) i.Caption & " " & i.Enabled))
                Dim group = more.Single(Function(i) i.Caption = "Device functions")
                ' A caption of "-" is a separator; only items whose Parent is the group are
                ' compared, in their menu order.
                Assert.Equal({"Reset to defaults True", "Values overview True", "- True", "Read device status False"},
                             more.Where(Function(i) i.Parent Is group).Select(Function(i) i.Caption & " " & i.Enabled)) ' offline: no device status
                Assert.Contains(more, Function(i) i.Caption = "Manual" AndAlso i.Parent Is Nothing)
                Assert.NotEqual("", F.ShowDeviceMenu(Pt))
            End Sub)
    End Sub

    <Fact>
    Public Sub DetermineUiHostsTheDtmUiStartsItsApplicationOrOpensTheDocument()
        ' A fresh temp folder holds an executable xdg-open script that writes its first argument
        ' into the file opened; putting the folder first on PATH makes it win over any installed
        ' opener.
        Dim opener = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Dim opened = IO.Path.Combine(opener, "opened")
        IO.Directory.CreateDirectory(opener)
        IO.File.WriteAllText(IO.Path.Combine(opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & opened & vbLf)
        Process.Start("chmod", "+x " & IO.Path.Combine(opener, "xdg-open")).WaitForExit()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", opener & IO.Path.PathSeparator & path) ' an opener that notes the file it gets
        Try
            Run(Sub()
                    Dim id = Open(Pt, "Offline &Parametrierung", PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN)
                    Assert.Contains("StandIn Pressure Transmitter", DtmUi(id).Controls.OfType(Of Label).Last.Text)
                    Assert.Equal("", Open(Pt, "Values overview")) ' the DTM's own window, not one of the frame
                    Dim app = Application.OpenForms.Cast(Of Form).Single(Function(w) w.Text.EndsWith(" - StandIn Pressure Transmitter DTM"))
                    Assert.Equal("", Open(Pt, "Manual"))
                    ' DTMWrapper and m_UiInitActive are non-public, so they are read through
                    ' reflection.
                    Dim wrapper = Pt.GetType.GetProperty("DTMWrapper", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Pt)
                    Assert.False(CBool(wrapper.GetType.GetField("m_UiInitActive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(wrapper))) ' no window is being set up
                    ' The opener runs as a separate process, so its output is awaited rather than
                    ' checked at once.
                    WaitFor(Function() IO.File.Exists(opened))
                    Assert.EndsWith("StandInDtms.htm", IO.File.ReadAllText(opened).Trim())
                    CType(F.PACTwareKernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO)
                    WaitFor(Function() app.IsDisposed) ' the released DTM closes its application
                End Sub)
        Finally
            ' Runs even when an assertion fails, so PATH is restored and the folder removed for
            ' the following tests.
            Environment.SetEnvironmentVariable("PATH", path)
            IO.Directory.Delete(opener, True)
        End Try
    End Sub

    <Fact>
    Public Sub SecondParameterWindowOfANodeIsRefusedUntilTheFirstIsClosed()
        Run(Sub()
                Dim id = F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, "")
                Assert.NotEqual("", id)
                ' The second request for the same node and type returns "" and adds nothing, which
                ' the count of 1 confirms.
                Assert.Equal("", F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, ""))
                Assert.Equal(1, Col.Count)
                Find(Of Button)(DtmUi(id), "Close").PerformClick() ' the DTM asks the frame to close it
                WaitFor(Function() Col.Count = 0)
                Assert.NotEqual("", F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, ""))
            End Sub)
    End Sub

    <Fact>
    Public Sub ValueChangedInTheDtmUiIsKeptInTheProjectAndSaved()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".PW4")
        Run(Sub()
                Dim ui = DtmUi(F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, ""))
                ' The parameter box is found by its current text "10"; Apply commits the new
                ' value, which marks the project as changed.
                Find(Of TextBox)(ui, "10").Text = "25"
                Find(Of Button)(ui, "Apply").PerformClick()
                Assert.True(F.PACTwareKernel.Project.Changed)
                Dim act = CType(F.PACTwareKernel, IPACTwareAction)
                Assert.True(act.SaveProject(file))
                Assert.True(act.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
                ' After OpenProject the earlier node object no longer belongs to the project, so
                ' Pt is looked up again by catalogue name; Single fails unless exactly one node
                ' matches.
                Pt = Enumerable.Range(1, K.Project.Collection.Count).Select(Function(i) K.Project.Collection.Item(i)).Single(Function(n) n.CatalogueObject.Name = "StandIn Pressure Transmitter")
                ui = DtmUi(F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, ""))
                Assert.NotNull(Find(Of TextBox)(ui, "25"))
            End Sub)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DtmRequestsForASecondUiAndForADialogReachTheFrame()
        Run(Sub()
                Dim ui = DtmUi(F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_EDIT, ""))
                Find(Of Button)(ui, "Online parameters...").PerformClick() ' IFdtActiveX.OpenActiveXControlRequest
                WaitFor(Function() Col.Count = 2)
                ' The window the DTM requested is the second entry and carries the online caption.
                Assert.Equal("Online Parametrierung", Col.Item(2).Caption)
                Find(Of TextBox)(ui, "10").Text = "30"
                Find(Of Button)(ui, "Apply").PerformClick()
                Assert.Equal("", Open(Pt, "Reset to defaults")) ' a function without UI: the DTM asks through IFdtDialog.UserDialog
                ' The reset runs asynchronously; the box showing "10" again proves the parameters
                ' went back to their defaults.
                WaitFor(Function() Find(Of TextBox)(ui, "10") IsNot Nothing)
                Assert.StartsWith("Reset all parameters of", Msgs.Last) ' answered Yes
            End Sub, True)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub ChannelWindowOpensAndPropertiesKeepTheComment()
        Run(Sub()
                Dim ch = Add(Pt.Parents.Item(1), "StandIn Temperature Transmitter").Childs.Item(1)
                Dim id = Open(ch, "Offline &Parametrierung", PACTwareEnumMenuTyp.ID_MENU_DEVICE_MAIN)
                ' A channel node's window holds a ctrlChannelParameter as its first direct child.
                Assert.IsType(Of PWDO_FDT12.ctrlChannelParameter)(CType(Col.Item(id), Form).Controls(0))
                Assert.NotNull(Find(Of Label)(DtmUi(id), "SensorType"))
                ' Each call opens the Properties window again, so the comment can be read back
                ' from a fresh window.
                Dim props = Function() Ctl(Of PWDO_FDT12.ctrlProperties)(F.ShowWindow(CType(Pt, IPACTwareDescriptor), PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, ""))
                ' The comment box is told apart as the tallest TextBox of the Properties control.
                Dim comment = Function(c As Control) All(c).OfType(Of TextBox).OrderBy(Function(t) t.Height).Last ' the comment box
                Dim p = props()
                comment(p).Text = "checked on site"
                ' Closing with the window's own button is what stores the comment on the node.
                Find(Of Button)(p, "&Schließen").PerformClick()
                Assert.Equal("checked on site", Pt.Comment)
                Assert.Equal("checked on site", comment(props()).Text)
            End Sub)
    End Sub
End Class
