Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>
''' Base of the tests that run the whole program: its real Main (PWPO) on a fresh registry with the stand-in DTMs
''' registered, the administrator logged in through the real login control, a script on the main window, then exit.
''' </summary>
Public MustInherit Class ProgramHarness
    Protected Const REG As String = "Software\PACTware\PACTware 4.0\"
    Protected F As PWPO.frmMain
    Protected K As IPACTwareKernel
    Protected P As IPACTwareProject
    Protected Col As IPACTwareWindowCollection
    ''' <summary>Answers to "save changes?" (button texts, then "Nein"); Seen: "login" and "changed" as they came;
    ''' Msgs: message boxes (answered Yes); Dialogs: the texts of windows Unexpected took (closed).</summary>
    Protected ReadOnly Answers As New Queue(Of String)
    Protected ReadOnly Seen As New List(Of String)
    Protected ReadOnly Msgs As New List(Of String)
    Protected ReadOnly Dialogs As New List(Of String)
    ''' <summary>Whether the project is closed unsaved before exit (else exit asks to save, answered from Answers).</summary>
    Protected ExitUnsaved As Boolean = True

    ''' <summary>A shown window (not the main window, login or "save changes?") to note in Dialogs and close: an error
    ''' report, or a modal window not of the frame (a message box nobody handled).</summary>
    Protected Overridable Function Unexpected(w As Form) As Boolean
        Return w.Controls.OfType(Of PWErrorMsg.ctrlErrorMsg).Any OrElse (w.Modal AndAlso Not TypeOf w Is PWPO.frmWindow)
    End Function

    ''' <summary>Mono saves a changed registry key on a timer 3 s later. A timer busy just as the runner unloads the test domain
    ''' makes Mono's timer thread fail while it is aborted, and the runner's exit then waits on the unload for ever: the unload
    ''' first waits out the saves the program's last runs started.</summary>
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Threading.Thread.Sleep(3500)
    End Sub

    ''' <summary>Runs before each start, on the emptied registry with the stand-in DTMs registered: what an installer writes.</summary>
    Protected Overridable Sub Install()
    End Sub

    ''' <summary>Runs before each script, on the main window's thread.</summary>
    Protected Overridable Sub Prepare()
    End Sub

    ''' <summary>Runs Main with a timer that answers the dialogs; script runs (after Prepare) once the main window shows, then
    ''' exit. Fails on the script's exception, and unless reportsExpected (the test checks them) on any message box or dialog.</summary>
    Protected Sub Run(script As Action, Optional reportsExpected As Boolean = False)
        Registry.LocalMachine.DeleteSubKeyTree(REG, False)
        F = Nothing
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInDtms.exe")).GetType("StandInDtms.Installer").GetMethod("Register").Invoke(Nothing, Nothing)
        Install()
        Dim failure As Exception = Nothing
        Dim ran As Boolean
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each w In Application.OpenForms.Cast(Of Form).ToArray()
                                    Dim login = w.Controls.OfType(Of PWUA.ctrlUserLogin).FirstOrDefault
                                    Dim changed = w.Controls.OfType(Of PWBO.ctrlChanged).FirstOrDefault
                                    If login IsNot Nothing Then
                                        Seen.Add("login")
                                        PWUtil4.clsComboBox.SetComboItemData(login.cmbUser, 4, -1)
                                        login.btOk.PerformClick()
                                    ElseIf changed IsNot Nothing Then
                                        Seen.Add("changed")
                                        Dim a = If(Answers.Count > 0, Answers.Dequeue, "Nein")
                                        changed.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = a).PerformClick()
                                    ElseIf TypeOf w Is PWPO.frmMain AndAlso w.Visible AndAlso F Is Nothing Then
                                        F = CType(w, PWPO.frmMain)
                                        K = F.PACTwareKernel
                                        P = K.Project
                                        Col = F
                                        AddHandler F.ShowMessageBoxAllowed, Sub(s, e)
                                                                               Msgs.Add(e.Message)
                                                                               e.Handled = True
                                                                               e.MessageReturn = PACTwareEnumMessageReturn.ID_MSGRC_YES
                                                                           End Sub
                                        F.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                Prepare()
                                                                                script()
                                                                                ran = True
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            If ExitUnsaved Then CType(K, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO)
                                                                            F.Close()
                                                                        End Sub))
                                    ElseIf w.Visible AndAlso Not TypeOf w Is PWPO.frmMain AndAlso Unexpected(w) Then
                                        Dialogs.Add(Texts(w))
                                        w.Close()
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
        Assert.True(ran)
        If reportsExpected Then Return
        Assert.Empty(Msgs)
        Assert.Empty(Dialogs)
    End Sub

    ''' <summary>Whether cond holds within the given seconds (the window's events handled meanwhile).</summary>
    Protected Shared Function Until(cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim sw = Stopwatch.StartNew
        Do Until cond() OrElse sw.ElapsedMilliseconds > seconds * 1000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return cond()
    End Function

    Protected Shared Sub WaitFor(cond As Func(Of Boolean))
        Assert.True(Until(cond))
    End Sub

    ''' <summary>A rescan through the kernel; the catalogue by name once the kernel has taken the new nodes.</summary>
    Protected Function Scan() As Dictionary(Of String, IPACTwareCatalogueNode)
        Dim old = K.Catalogue
        Assert.True(CType(K, IPACTwareAction).ScanDeviceCatalogue())
        Until(Function() K.Catalogue IsNot old, 30)
        Return CatalogueNodes().ToDictionary(Function(n) n.Name)
    End Function

    Protected Function CatalogueNodes() As IEnumerable(Of IPACTwareCatalogueNode)
        Return Enumerable.Range(1, K.Catalogue.Count).Select(Function(i) K.Catalogue.Item(i))
    End Function

    Protected Function Nodes() As IEnumerable(Of IPACTwareProjectNode)
        Return Enumerable.Range(1, P.Collection.Count).Select(Function(i) P.Collection.Item(i))
    End Function

    ''' <summary>Adds the catalogue's device whose name holds name below parent (Nothing: top level) as the frame's Device/Add does; returns the new device node.</summary>
    Protected Function Add(parent As IPACTwareProjectNode, name As String) As IPACTwareProjectNode
        Dim cat = CatalogueNodes().First(Function(c) c.Name.Contains(name))
        Dim before = Nodes().Select(AddressOf Id).ToList
        Assert.True(P.AddProjectNode(If(parent Is Nothing, "", Id(parent)), "", Id(cat), PWUtil4.clsGuid.GetGuid))
        Return Nodes().Single(Function(n) Not before.Contains(Id(n)) AndAlso n.CatalogueObject Is cat)
    End Function

    Protected Shared Function Id(n As Object) As String
        Return CType(n, IPACTwareDescriptor).id
    End Function

    ''' <summary>c and all controls within.</summary>
    Protected Shared Iterator Function All(c As Control) As IEnumerable(Of Control)
        Yield c
        For Each x As Control In c.Controls
            For Each y In All(x)
                Yield y
            Next
        Next
    End Function

    ''' <summary>The texts of c and all controls within.</summary>
    Protected Shared Function Texts(c As Control) As String
        Return c.Text & " " & String.Join(" ", c.Controls.Cast(Of Control).Select(AddressOf Texts))
    End Function
End Class
