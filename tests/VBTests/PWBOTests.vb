' Tests the kernel through its interfaces, each test on its own temporary directory and registry
' entries that point the kernel at the database, user administration, FakeDiagnosisData and the
' FakeDevice types. The Ui PWFake answers kernel calls: BeginInvoke only queues work in Pending,
' and Pump runs that work later. Start builds a kernel, hooks an error sink that copies each
' error's description into Errors, logs in through Modal and runs Initialise. Dispose terminates
' the kernel and requires Errors to be empty. FakeDevice's shared Log records scans, loads and
' terminations so tests can assert what the kernel asked for and in which order.
Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>Test-side device object, loaded through the registry. Its catalogue node and project nodes are PWFakes.</summary>
Public Class FakeDevice
    Inherits PWUtil4.clsPWBase
    Implements IPACTwareDevice, IPACTwareDevice2, IPACTwareDeviceInt
    ''' <summary>
    ''' Shared by FakeDevice and FakeDevice2. GetCatalogueNodes resets it on the failing call, so
    ''' only the first device scanned after it is set fails.
    ''' </summary>
    Public Shared FailScan As Boolean
    ''' <summary>
    ''' Shared by both device types, with entries "scan {id}", "load data" and "terminate {id}".
    ''' Tests clear it before Start because it outlives each kernel.
    ''' </summary>
    Public Shared Log As New List(Of String)
    ''' <summary>
    ''' Sinks told of catalogue scans. m_Sinks2 below gets node create, delete and move events.
    ''' </summary>
    Private ReadOnly m_Sinks As New List(Of IPACTwareDeviceEvents)
    Private ReadOnly m_Sinks2 As New List(Of IPACTwareDeviceEvents2)
    ''' <summary>
    ''' Set only by Initialise. Node and DeleteNode go through it to the kernel's database, so they
    ''' need Initialise to have run first.
    ''' </summary>
    Private m_Kernel As IPACTwareKernel

    ''' <summary>
    ''' Built from the runtime type, so FakeDevice2 reports "{FakeDevice2}". That matches the PWDO
    ''' registry key it is registered under, and its catalogue id becomes "C{FakeDevice2}".
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareDescriptor_id As String
        Get
            Return "{" & [GetType].Name & "}"
        End Get
    End Property

    ''' <summary>
    ''' Id, data and name all equal id. CreateCatalogueNodeFromBlob can therefore rebuild a node
    ''' with the same id from the data the kernel saved.
    ''' </summary>
    Private Function Catalogue(id As String) As IPACTwareCatalogueNode
        Dim c As New PWFake
        Dim none As New PWFake
        For Each k In {"get_id", "GetData", "get_Name"}
            c.Calls(k) = Function(a) id
        Next
        c.Calls("get_DeviceObject") = Function(a) Me
        ' Both protocol collections are a PWFake with no calls set up.
        c.Calls("get_RequiredProtocols") = Function(a) none.Proxy
        c.Calls("get_SupportedProtocols") = Function(a) none.Proxy
        Return CType(c.Proxy, IPACTwareCatalogueNode)
    End Function

    ''' <summary>A project node saved as its id; it registers with the database like a real device's node.</summary>
    Private Function Node(id As String, parent As IPACTwareProjectNode, cat As IPACTwareCatalogueNode) As Boolean
        Dim n As New PWFake
        Dim none As New PWFake
        ' The saved data is the id itself, so CreateNodeFromBlob gets back the id the node had.
        For Each k In {"get_id", "GetData", "get_Caption"}
            n.Calls(k) = Function(a) id
        Next
        n.Calls("get_CatalogueObject") = Function(a) cat
        n.Calls("get_DeviceObject") = Function(a) Me
        ' The kernel stands as the parent of every project node made here.
        n.Calls("get_ParentNode") = Function(a) m_Kernel
        n.Calls("get_typ") = Function(a) PACTwareEnumObjectTyp.ID_PWPROJECTNODE
        n.Calls("get_Childs") = Function(a) none.Proxy
        n.Calls("get_Parents") = Function(a) none.Proxy
        ' The node joins the database before any sink hears of it, so a sink that looks it up
        ' finds it.
        m_Kernel.Database.AddPersistentObject(CType(n.Proxy, IPACTwareDescriptor))
        ' The sink list is copied first, so a sink that adds or removes sinks during the callback
        ' does not change the list being walked.
        m_Sinks2.ToList.ForEach(Sub(s) s.OnCreateNode(parent, CType(n.Proxy, IPACTwareProjectNode), True))
        Return True
    End Function

    Public Function GetCatalogueNodes() As Boolean Implements IPACTwareDevice.GetCatalogueNodes
        ' Logged before the failure check, so a failed scan still counts in Log.
        Log.Add("scan " & IPACTwareDescriptor_id)
        If FailScan Then
            FailScan = False
            Return False
        End If
        Dim col As New PWFake
        Dim cat = Catalogue("C" & IPACTwareDescriptor_id)
        ' A one-node collection. Item answers the same node for any index.
        col.Calls("get_Count") = Function(a) 1
        col.Calls("Item") = Function(a) cat
        m_Sinks.ToList.ForEach(Sub(s) s.OnGetCatalogueNodes(CType(col.Proxy, IPACTwareCatalogueNodeCollection)))
        Return True
    End Function

    Public Function CreateNode(parent As IPACTwareProjectNode, clipboard As IPACTwareProjectNode, cataloguenode As IPACTwareCatalogueNode) As Boolean Implements IPACTwareDevice.CreateNode
        ' A new braced GUID string serves as the node's id.
        Return Node(Guid.NewGuid.ToString("B"), parent, cataloguenode)
    End Function

    Public Function DeleteNode(node As IPACTwareProjectNode, deletepermanent As Boolean) As Boolean Implements IPACTwareDevice.DeleteNode
        ' Taken out of the database before the sinks are told, the reverse of Node's order.
        m_Kernel.Database.RemovePersistentObject(CType(node, IPACTwareDescriptor))
        m_Sinks2.ToList.ForEach(Sub(s) s.OnDeleteNode(node, True))
        Return True
    End Function

    Public Function MoveNode(node As IPACTwareProjectNode, newparentnode As IPACTwareProjectNode) As Boolean Implements IPACTwareDevice.MoveNode
        m_Sinks2.ToList.ForEach(Sub(s) s.OnMoveNode(node, newparentnode, Nothing, True))
        Return True
    End Function

    Public Function CreateNodeFromBlob(parentnode As IPACTwareDescriptor, data As String) As Boolean Implements IPACTwareDeviceInt.CreateNodeFromBlob
        ' The saved data becomes the id. The catalogue node is rebuilt from this device's own id
        ' rather than from anything saved.
        Return Node(data, CType(parentnode, IPACTwareProjectNode), Catalogue("C" & IPACTwareDescriptor_id))
    End Function

    Public Function CreateCatalogueNodeFromBlob(data As String) As IPACTwareCatalogueNode Implements IPACTwareDeviceInt.CreateCatalogueNodeFromBlob
        ' After a restart with a saved catalogue, this entry appears in Log instead of a "scan"
        ' entry.
        Log.Add("load " & data)
        Return Catalogue(data)
    End Function

    Public Function Initialise(kernel As IPACTwareKernel) As Boolean Implements IPACTwareDeviceInt.Initialise
        m_Kernel = kernel
        Return True
    End Function

    Public Sub Terminate() Implements IPACTwareDeviceInt.Terminate
        Log.Add("terminate " & IPACTwareDescriptor_id)
    End Sub

    Public Function AddEventSink(sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.AddEventSink
        m_Sinks.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink(sink As IPACTwareDeviceEvents) As Boolean Implements IPACTwareDevice.RemoveEventSink
        Return m_Sinks.Remove(sink)
    End Function

    Public Function AddEventSink2(sink As IPACTwareDeviceEvents2) As Boolean Implements IPACTwareDevice2.AddEventSink
        m_Sinks2.Add(sink)
        Return True
    End Function

    Public Function RemoveEventSink2(sink As IPACTwareDeviceEvents2) As Boolean Implements IPACTwareDevice2.RemoveEventSink
        Return m_Sinks2.Remove(sink)
    End Function

    Public Function CreateNodeFromClipboardBlob(parentnode As IPACTwareDescriptor, data As String) As String Implements IPACTwareDeviceInt.CreateNodeFromClipboardBlob
        Return ""
    End Function

    Public Function ExchangeProjectNode(prjnod As IPACTwareProjectNode, cataloguenod As IPACTwareCatalogueNode, refid As String) As Boolean Implements IPACTwareDevice.ExchangeProjectNode
        Return False
    End Function

    Public Property Language As Integer Implements IPACTwareDevice.Language
    Public Event OnExchangeProjectNode As OnExchangeProjectNodeEventHandler Implements IPACTwareDevice.OnExchangeProjectNode
End Class

''' <summary>
''' Only its type name differs. Registering it gives the kernel a second device with id
''' "{FakeDevice2}" that shares FakeDevice's static FailScan and Log.
''' </summary>
Public Class FakeDevice2
    Inherits FakeDevice
End Class

''' <summary>Test-side diagnosis data (the kernel only loads and initialises it).</summary>
Public Class FakeDiagnosisData
    Implements IPACTwareDiagnosisData
    Public Function Initialize(pwbo As IPACTwareKernel, guiThreadInvoker As IPACTwareGUIThreadInvoker) As Boolean Implements IPACTwareDiagnosisData.Initialize
        ' True only when both the kernel and the invoker are given.
        Return pwbo IsNot Nothing AndAlso guiThreadInvoker IsNot Nothing
    End Function
    Public ReadOnly Property CurrentStateDataView As Object Implements IPACTwareDiagnosisData.CurrentStateDataView
    Public ReadOnly Property HistoryStateDataView As Object Implements IPACTwareDiagnosisData.HistoryStateDataView
    Public Sub EnableGuiThreadAccess(control As Object) Implements IPACTwareDiagnosisData.EnableGuiThreadAccess
    End Sub
    Public Sub DisableGuiThreadAccess() Implements IPACTwareDiagnosisData.DisableGuiThreadAccess
    End Sub
    Public Function SetRowFilter(tableName As String, conditionText As String, showOnlyLastState As Boolean) As Boolean Implements IPACTwareDiagnosisData.SetRowFilter
        Return False
    End Function
    Public Sub ExportToCsv(fullFileName As String, includeHeaderRow As Boolean) Implements IPACTwareDiagnosisData.ExportToCsv
    End Sub
    Public Sub ImportFromCsv(fullFileName As String) Implements IPACTwareDiagnosisData.ImportFromCsv
    End Sub
    Public Sub Clear(tableName As String) Implements IPACTwareDiagnosisData.Clear
    End Sub
End Class

''' <summary>The kernel started as the frame starts it, with a fake UI kernel whose BeginInvoke queues and whose windows run at once.</summary>
<Collection("PWUtil4 globals")>
Public Class PWBOTests
    Implements IDisposable
    Private Const REG As String = "Software\PACTware\PACTware 4.0\"
    ''' <summary>
    ''' A fresh directory for each test class instance, with a trailing "/" so file names can be
    ''' appended. The constructor stores it as the root PATH value.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "pwbo" & Guid.NewGuid.ToString("N"))).FullName & "/"
    Private ReadOnly Ui As New PWFake
    Private ReadOnly Wnd As New PWFake
    ''' <summary>
    ''' Work the kernel passed to BeginInvoke. It runs only when Pump is called.
    ''' </summary>
    Private ReadOnly Pending As New Queue(Of Action)
    Private ReadOnly Messages As New List(Of String)
    Private ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' Set when the kernel calls AddEventSink3. StartAsyncAction reports completion through it, so
    ''' the kernel must register before any async action starts.
    ''' </summary>
    Private UiSink As IPACTwareUIKernelEvents3
    ''' <summary>
    ''' What ShowModalWindow does with the shown control. Start sets it to log in; tests replace it
    ''' to click a button.
    ''' </summary>
    Private Modal As Action(Of Control)
    Private Kernel As PWBO.clsPWBO

    Public Sub New()
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "", "PATH", Dir)
        Register("PWDB", GetType(PWDB.clsPWDB))
        Register("PWUA", GetType(PWUA.clsPWUA))
        Register("PWDiagnosisData", GetType(FakeDiagnosisData))
        Register("PWDO\{FakeDevice}", GetType(FakeDevice))
        ' This is the same empty PATH that StartFailsWhenAPartIsNotRegistered writes to make Start
        ' fail, so FakeDevice2 stays out of the other tests' scans.
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "PWDO\{FakeDevice2}", "PATH", "") ' registered by one test only
        Using sha = Security.Cryptography.SHA256.Create() ' the administrator logs in without a password
            ' The stored value is the hexadecimal SHA-256 of zero bytes, with BitConverter's
            ' dashes removed.
            PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "PWUA", "Administrator", BitConverter.ToString(sha.ComputeHash(New Byte() {})).Replace("-", ""))
        End Using
        ' Progress reports are always accepted.
        Wnd.Calls("OnProgress") = Function(a) True
        With Ui.Calls
            .Add("get_Language", Function(a) &H407)
            ' a(0) is the delegate and a(1) an optional argument array. The call is only queued,
            ' and the completed Task returned lets the caller go on without waiting.
            .Add("BeginInvoke", Function(a) As Object
                                    Dim d = CType(a(0), System.[Delegate])
                                    Dim args = If(a.Length > 1, CType(a(1), Object()), Nothing)
                                    Pending.Enqueue(Sub() d.DynamicInvoke(args))
                                    Return Threading.Tasks.Task.CompletedTask
                                End Function)
            .Add("ShowProgressWindow", Function(a) As Object
                                           ' The window's OnLoad runs at once with the Wnd proxy.
                                           ' The pump then runs whatever OnLoad queued before
                                           ' "{P}" returns as the window id.
                                           CType(a(0), IPACTwareWindowEvents).OnLoad(CType(Wnd.Proxy, IPACTwareWindow))
                                           Pump()
                                           Return "{P}"
                                       End Function)
            ' Passes the current Modal to PWFake.ShowModal.
            .Add("ShowModalWindow", Function(a) PWFake.ShowModal(a, Modal))
            ' Records the message text a(1). Add returns Nothing, so If falls through to
            ' ID_MSGRC_YES and every box is answered yes.
            .Add("ShowMessageBox", Function(a) If(Add(Messages, a(1)), PACTwareEnumMessageReturn.ID_MSGRC_YES))
            .Add("AddEventSink3", Function(a) As Object
                                      UiSink = CType(a(0), IPACTwareUIKernelEvents3)
                                      Return True
                                  End Function)
            .Add("StartAsyncAction", Function(a) As Object ' runs the providers (the database's load) and reports the end
                                         Dim col = CType(a(2), IPACTwareAsyncActionProviderCollection)
                                         Dim ok = True
                                         ' Providers are indexed from 1, and a(0) is the action
                                         ' id. AndAlso stops starting providers once one has
                                         ' failed, and ok then reports False.
                                         For i = 1 To col.Count
                                             ok = ok AndAlso col.Item(i).StartAction(CStr(a(0)), CType(New PWFake().Proxy, IPACTwareAsyncActionEvents))
                                         Next
                                         ' Queued work from the providers runs before the end is
                                         ' reported, so the kernel sees the load finished when
                                         ' OnStartAsyncAction arrives.
                                         Pump()
                                         UiSink.OnStartAsyncAction(CStr(a(0)), ok)
                                         Return True
                                     End Function)
        End With
    End Sub

    ''' <summary>
    ''' The kernel finds a part by the assembly file in PATH and the type's full name in OBJECT.
    ''' </summary>
    Private Shared Sub Register(key As String, t As Type)
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, key, "PATH", t.Assembly.Location)
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, key, "OBJECT", t.FullName)
    End Sub

    ''' <summary>
    ''' Returns Nothing so it fits single-line lambdas that must return a value, and so it can be
    ''' the first operand of If.
    ''' </summary>
    Private Shared Function Add(list As List(Of String), item As Object) As Object
        list.Add(CStr(item))
        Return Nothing
    End Function

    Private Sub Pump()
        ' Keeps going until the queue is empty, including work queued by the work it runs.
        While Pending.Count > 0
            Pending.Dequeue()()
        End While
    End Sub

    ''' <summary>New kernel, Initialise with the fake UI kernel (administrator login in the real dialog), then the queued work.</summary>
    Private Function Start() As Boolean
        Kernel = New PWBO.clsPWBO
        Dim sink As New PWFake
        sink.Calls("get_id") = Function(a) "{ERRORS}"
        ' a(0) is the error's key. It is looked up in the kernel's error handler to record the
        ' description.
        sink.Calls("OnAdd") = Function(a) Add(Errors, CType(Kernel, IPACTwareErrorHandler).ErrorItem(a(0)).Description)
        CType(Kernel, IPACTwareErrorHandler).AddEventSink(CType(sink.Proxy, IPACTwareErrorhandlerEvents))
        Modal = Sub(c)
                    Dim login = CType(c, PWUA.ctrlUserLogin)
                    ' The login control's OK button is clicked with the combo set through
                    ' SetComboItemData, as the administrator login.
                    PWUtil4.clsComboBox.SetComboItemData(login.cmbUser, 4, -1)
                    login.btOk.PerformClick()
                End Sub
        ' Start returns what Initialise returned. The work Initialise queued runs afterwards, in
        ' Pump.
        Start = CType(Kernel, IPACTwareKernelInt).Initialise(CType(Ui.Proxy, IPACTwareUIKernel))
        Pump()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Skipped when Start never ran or a test already disposed the kernel and cleared Kernel.
        If Kernel Is Nothing Then Return
        CType(Kernel, IPACTwareKernelInt).Terminate()
        Kernel.Dispose()
        ' Tests that expect errors must clear Errors before they end, or this fails.
        Assert.Empty(Errors)
    End Sub

    Private ReadOnly Property Project As IPACTwareProject4
        Get
            Return CType(CType(Kernel, IPACTwareKernel).Project, IPACTwareProject4)
        End Get
    End Property

    Private ReadOnly Property Plant As IPACTwarePlant3
        Get
            Return CType(Kernel, IPACTwareKernel3).Plant
        End Get
    End Property

    ''' <summary>A project sink recording its events; it allows every add and remove.</summary>
    Private Function ProjectEvents() As List(Of String)
        Dim events As New List(Of String)
        Dim sink As New PWFake
        sink.Calls("get_id") = Function(a) "{PROJECTSINK}"
        sink.Calls("AddProjectNodeValid") = Function(a) True
        sink.Calls("RemoveProjectNodeValid") = Function(a) True
        ' The recorded text is "add", a(0), then a(2). The test below shows these as the refid and
        ' True.
        sink.Calls("OnAddProjectNode") = Function(a) Add(events, "add " & CStr(a(0)) & " " & CStr(a(2)))
        sink.Calls("OnRemoveProjectNode") = Function(a) Add(events, "remove " & CStr(a(0)))
        sink.Calls("OnMoveProjectNode") = Function(a) Add(events, "move " & CStr(a(0)) & " " & CStr(a(3)))
        CType(Project, IPACTwareProject3).AddEventSink3(CType(sink.Proxy, IPACTwareProjectEvents3))
        Return events
    End Function

    ''' <summary>Adds a device node from the device's catalogue node and returns it.</summary>
    Private Function AddDevice(refid As String, Optional parentid As String = "") As IPACTwareProjectNode
        ' An empty parentid means the top level. Catalogue item 1 is the only catalogue node when
        ' only FakeDevice is registered. The new node is taken as the last in the collection.
        Assert.True(Project.AddProjectNode(parentid, "", CType(CType(Kernel, IPACTwareKernel).Catalogue.Item(1), IPACTwareDescriptor).id, refid))
        Return Project.Collection.Item(Project.Collection.Count)
    End Function

    Private Function AddPlant(parent As IPACTwarePlantNode3, previous As IPACTwarePlantNode3, caption As String, Optional link As IPACTwareProjectNode = Nothing) As IPACTwarePlantNode3
        Dim refid = ""
        Assert.True(Plant.AddPlantNode(parent, previous, caption, Nothing, link, refid))
        Return Plant.Collection.Item(Plant.Collection.Count)
    End Function

    Private Function PlantNode(caption As String) As IPACTwarePlantNode3
        ' Single throws unless exactly one plant node has the caption.
        Return Enumerable.Range(1, Plant.Collection.Count).Select(Function(i) Plant.Collection.Item(i)).Single(Function(n) n.Caption = caption)
    End Function

    <Fact>
    Public Sub StartLoadsThePartsThroughTheRegistryAndTerminateEndsThem()
        FakeDevice.Log.Clear()
        Assert.True(Start())
        Assert.IsType(Of PWDB.clsPWDB)(CType(Kernel, IPACTwareKernel).Database)
        Assert.Equal(PACTwareEnumUserRole.ID_USER_ADMINISTRATOR, CType(Kernel, IPACTwareKernel).UserRole)
        Assert.IsType(Of FakeDiagnosisData)(CType(Kernel, IPACTwareDiagnosis).PWDiagnosisData)
        ' Exactly one scan, because FakeDevice2's PATH is empty.
        Assert.Equal({"scan {FakeDevice}"}, FakeDevice.Log)
        CType(Kernel, IPACTwareKernelInt).Terminate()
        Assert.Equal("terminate {FakeDevice}", FakeDevice.Log.Last)
        Kernel.Dispose()
        ' Cleared so the test class's Dispose does not terminate the kernel a second time.
        Kernel = Nothing
    End Sub

    <Theory, InlineData("PWDB"), InlineData("PWDiagnosisData")>
    Public Sub StartFailsWhenAPartIsNotRegistered(key As String)
        ' Emptying PATH unregisters the part under test, and Initialise then returns False.
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, key, "PATH", "")
        Assert.False(Start())
    End Sub

    <Fact>
    Public Sub ScanGoesOnPastAFailingDeviceAndTheSavedCatalogueLoadsBack()
        Register("PWDO\{FakeDevice2}", GetType(FakeDevice2))
        ' The first device scanned fails and the second succeeds.
        FakeDevice.FailScan = True
        FakeDevice.Log.Clear()
        Assert.True(Start())
        ' Both scans are logged, but only the successful device's node reaches the catalogue.
        Assert.Equal(2, FakeDevice.Log.Count)
        Dim catalogue = CType(Kernel, IPACTwareKernel).Catalogue
        Assert.Equal(1, catalogue.Count)
        Dim id = CType(catalogue.Item(1), IPACTwareDescriptor).id
        ' Substring(5) drops "scan ". If Log is {"scan {FakeDevice}", "scan {FakeDevice2}"}, the
        ' expected id is "C{FakeDevice2}".
        Assert.Equal("C" & FakeDevice.Log(1).Substring(5), id)
        ' Terminates this kernel, and the next Start builds a new one from the same directory.
        Dispose()
        FakeDevice.Log.Clear()
        Assert.True(Start())
        ' No scan happens on this start. The catalogue comes back through
        ' CreateCatalogueNodeFromBlob with the saved id.
        Assert.Equal({"load " & id}, FakeDevice.Log)
        Assert.Equal(id, CType(CType(Kernel, IPACTwareKernel).Catalogue.Item(1), IPACTwareDescriptor).id)
    End Sub

    <Fact>
    Public Sub NewProjectAsksToSaveAChangedPlantAndCancelKeepsIt()
        Assert.True(Start())
        AddPlant(Nothing, Nothing, "A")
        ' The click goes to the "Abbrechen" button in the dialog's single FlowLayoutPanel.
        ' NewProject returns False and the plant stays.
        Modal = Sub(c) c.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = "Abbrechen").PerformClick()
        Assert.False(CType(Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Assert.Equal(1, Plant.Collection.Count)
        ' Answering "Nein" discards the plant, and the new project starts unchanged.
        Modal = Sub(c) c.Controls.OfType(Of FlowLayoutPanel).Single.Controls.OfType(Of Button).Single(Function(b) b.Text = "Nein").PerformClick()
        Assert.True(CType(Kernel, IPACTwareAction).NewProject("", PACTwareEnumSaveMode.ID_SAVE_ASK))
        Assert.Equal(0, Plant.Collection.Count)
        Assert.False(Plant.Changed)
    End Sub

    <Fact>
    Public Sub LogKeepsEntriesOnlyWhileASinkListensAndErrorsAlways()
        Assert.True(Start())
        Dim log = CType(Kernel, IPACTwareLog)
        Dim keys As New List(Of String)
        Dim sink As New PWFake
        Dim src = CType(Kernel, IPACTwareDescriptor)
        CType(Kernel, IPACTwareLog3).Add(src, Nothing, PACTwareEnumLogTyp.ID_LOG_WARNING, "unheard")
        ' With no log sink listening, the entry is not kept.
        Assert.Equal(0, log.LogCount)
        sink.Calls("get_id") = Function(a) "{LOGSINK}"
        sink.Calls("OnAdd") = Function(a) Add(keys, a(0))
        Assert.True(log.AddEventSink(CType(sink.Proxy, IPACTwareLogEvents)))
        ' The same sink cannot be added twice.
        Assert.False(log.AddEventSink(CType(sink.Proxy, IPACTwareLogEvents)))
        CType(Kernel, IPACTwareLog3).Add(src, src, PACTwareEnumLogTyp.ID_LOG_WARNING, "heard")
        ' The entry's key arrives as the first argument of the sink's OnAdd.
        Dim entry = CType(log.LogItem(keys.Last), IPACTwareLogDescriptor3)
        Assert.Equal({"heard", "ID_LOG_WARNING"}, {entry.Description, entry.Typ.ToString})
        Assert.Same(src, entry.Destination)
        Assert.True(log.RemoveEventSink(CType(sink.Proxy, IPACTwareLogEvents)))
        ' Errors still reach the error sink hooked in Start after the log sink is gone.
        CType(Kernel, IPACTwareErrorHandler).Add(src, "boom")
        Assert.Equal({"boom"}, Errors)
        ' Cleared so Dispose's empty check passes.
        Errors.Clear()
    End Sub

    <Fact>
    Public Sub DeviceNodesReportTheirRefidWhenAddedMovedAndRemoved()
        Assert.True(Start())
        Dim events = ProjectEvents()
        Dim a = AddDevice("R1")
        Dim b = AddDevice("R2")
        Dim ida = CType(a, IPACTwareDescriptor).id
        Dim idb = CType(b, IPACTwareDescriptor).id
        Assert.False(Project.MoveProjectNode(idb, ida)) ' a offers no protocol b needs
        ' An empty new parent means the top level, and the move is reported with the moved node's
        ' id.
        Assert.True(Project.MoveProjectNode(idb, ""))
        AddDevice("R4", ida) ' nor one a new device needs: it goes to the top level
        ' An unknown id fails without raising any event.
        Assert.False(Project.RemoveProjectNode("{UNKNOWN}", "R0"))
        ' The remove event carries the refid passed here, "R3", not the one given when the node
        ' was added.
        Assert.True(Project.RemoveProjectNode(ida, "R3"))
        Assert.Equal({"add R1 True", "add R2 True", "move " & idb & " True", "add R4 True", "remove R3"}, events)
        ' With a removed, b is first in the collection.
        Assert.Same(b, Project.Collection.Item(1))
        Assert.True(Project.Changed)
    End Sub

    <Fact>
    Public Sub PlantNodesAddMoveAndRemoveKeepingTheSiblingOrder()
        Assert.True(Start())
        ' D goes after A at the top level. B and then E are each added as a first child of A, so E
        ' ends up before B.
        Dim a = AddPlant(Nothing, Nothing, "A")
        Dim d = AddPlant(Nothing, a, "D")
        Dim b = AddPlant(a, Nothing, "B")
        Dim c = AddPlant(b, Nothing, "C")
        Dim e = AddPlant(a, Nothing, "E")
        Dim refid = ""
        Assert.Same(e, b.Previous)
        Assert.Same(a, d.Previous)
        Assert.False(Plant.AddPlantNode(b, a, "X", Nothing, Nothing, refid)) ' previous must be a child of parent
        Assert.False(CBool(Plant.MovePlantNode(c, Nothing, a, refid))) ' not below itself
        ' Afterwards c's parent is a and c follows b, so b is left without children.
        Assert.True(CBool(Plant.MovePlantNode(a, b, c, refid)))
        Assert.Equal({a, b}, {c.Parent, c.Previous})
        Assert.Equal(0, b.Children.Count)
        ' Removing a takes b, c and e with it, leaving only d, which is now first.
        Assert.True(Plant.RemovePlantNode(a, refid))
        Assert.Equal({d}, {Plant.Collection.Item(1)})
        Assert.Equal(1, Plant.Collection.Count)
        Assert.Null(d.Previous)
        Assert.True(Plant.Changed)
    End Sub

    <Fact>
    Public Sub PlantTreeAndDeviceLinkSurviveSaveOpenSaveOpenAndTheLinkGoesWithTheDevice()
        Assert.True(Start())
        ' The project file sits in the test's own directory.
        Dim file = Dir & "plant.PW4"
        Dim device = AddDevice("R1")
        Dim id = CType(device, IPACTwareDescriptor).id
        Dim a = AddPlant(Nothing, Nothing, "A")
        Dim b = AddPlant(a, Nothing, "B", device)
        Dim c = AddPlant(b, Nothing, "C")
        AddPlant(a, b, "B2")
        Dim created = a.CreationDate
        For round = 1 To 2 ' the second save writes nodes whose links were loaded but never looked up
            Assert.True(CType(Kernel, IPACTwareAction).SaveProject(file))
            Assert.False(Plant.Changed Or Project.Changed)
            Assert.True(CType(Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
        Next
        Assert.Equal(4, Plant.Collection.Count)
        Assert.Equal({"A", "B"}, {PlantNode("B").Parent.Caption, PlantNode("C").Parent.Caption})
        ' B2 follows B, and B is first under A.
        Assert.Equal({"B", Nothing}, {PlantNode("B2").Previous?.Caption, PlantNode("B").Previous?.Caption})
        Assert.Equal(id, CType(PlantNode("B").ProjectNode, IPACTwareDescriptor).id)
        Assert.InRange(PlantNode("A").CreationDate, created.AddSeconds(-1), created) ' stored to the second, not the time of the open
        ' Removing the linked device leaves B without a project node.
        Assert.True(Project.RemoveProjectNode(id, "R2"))
        Assert.Null(PlantNode("B").ProjectNode)
    End Sub

    <Fact>
    Public Sub SafeCopyIsASiblingFileThatKillSaveCopyDeletes()
        Assert.True(Start())
        Dim act = CType(Kernel, IPACTwareAction)
        Dim file = Dir & "s.PW4"
        Assert.True(act.SaveProject(file))
        ' A second save with True writes a copy named "~$s.PW4" beside the project file. The
        ' project keeps the original name.
        Assert.True(act.SaveProject(file, True))
        Assert.True(IO.File.Exists(Dir & "~$s.PW4"))
        Assert.Equal(file, Project.Name)
        Assert.True(act.KillSaveCopy(file))
        Assert.False(IO.File.Exists(Dir & "~$s.PW4"))
        ' Deleting again still succeeds when there is no copy left.
        Assert.True(act.KillSaveCopy(file))
    End Sub
End Class
