Imports Xunit
Imports PWID
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging

''' <summary>Test-side fake: any set of PWID interfaces; members answer from Calls (by name), else their default.</summary>
Public Class PWDBFake
    Inherits Proxies.RealProxy
    Implements IRemotingTypeInfo
    ''' <summary>
    ''' Keys are member names as reflection reports them, so property getters are registered as
    ''' "get_Name". Overloads of one name share an entry. Each function receives the call's argument
    ''' array.
    ''' </summary>
    Public ReadOnly Calls As New Dictionary(Of String, Func(Of Object(), Object))
    ''' <summary>
    ''' The interfaces this proxy claims to implement. CanCastTo answers from this list.
    ''' </summary>
    Private ReadOnly m_Types As Type()
    ''' <summary>
    ''' The proxy is based on MarshalByRefObject, yet it can be cast to any listed interface,
    ''' because the runtime asks CanCastTo before casting.
    ''' </summary>
    Public Sub New(ParamArray types As Type())
        MyBase.New(GetType(MarshalByRefObject))
        m_Types = types
    End Sub
    ''' <summary>
    ''' Returns the transparent proxy. Every member call on it is routed to Invoke.
    ''' </summary>
    Public Function Obj() As Object
        Return GetTransparentProxy()
    End Function
    ''' <summary>
    ''' True when t is one of the listed types or a base of one. For example, asking for
    ''' IPACTwareKernel succeeds when IPACTwareKernel3 is listed and inherits from it. A cast to any
    ''' other type fails.
    ''' </summary>
    Public Function CanCastTo(t As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return Array.Exists(m_Types, Function(x) t.IsAssignableFrom(x))
    End Function
    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim m = CType(msg, IMethodCallMessage)
        Dim f As Func(Of Object(), Object) = Nothing
        Dim ret As Object = Nothing
        Dim rt = CType(m.MethodBase, Reflection.MethodInfo).ReturnType
        ' An unregistered member leaves ret as Nothing, which becomes a default value on the next
        ' line.
        If Calls.TryGetValue(m.MethodName, f) Then ret = f(m.Args)
        ' Void members drop whatever the function returned. A value-type result must already have
        ' exactly that type, or the type's default takes its place: a Boolean True from Add passes
        ' for a Boolean member, while "key" returned for an Integer member becomes 0. Reference
        ' results pass through unchanged.
        If rt Is GetType(Void) Then ret = Nothing Else If rt.IsValueType AndAlso Not rt.IsInstanceOfType(ret) Then ret = Activator.CreateInstance(rt)
        ' No out arguments are returned (Nothing, 0), so ByRef parameters are never written back
        ' to the caller.
        Return New ReturnMessage(ret, Nothing, 0, m.LogicalCallContext, m)
    End Function
End Class

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own directory, database and
''' recording lists.
''' </summary>
Public Class PWDBTests
    ''' <summary>
    ''' The GUID in "N" format makes the folder name unique for each instance.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "pwdb" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Db As New PWDB.clsPWDB
    ''' <summary>
    ''' Implements several kernel interfaces at once, so the database can cast the one kernel object
    ''' to whichever interface it needs.
    ''' </summary>
    Private ReadOnly Kernel As New PWDBFake(GetType(IPACTwareKernel), GetType(IPACTwareKernel3), GetType(IPACTwareErrorHandler), GetType(IPACTwareLog),
                                            GetType(IPACTwareKernelInt), GetType(IPACTwareLoadAction), GetType(IPACTwareAction), GetType(IPACTwareDescriptor))
    ''' <summary>
    ''' Created, Messages, Errors and Events record, in call order, what the database passed to the
    ''' fakes. The tests assert on them.
    ''' </summary>
    Private ReadOnly Created As New List(Of String)
    Private ReadOnly Messages As New List(Of String)
    Private ReadOnly Errors As New List(Of String)
    Private ReadOnly Events As New List(Of String)
    ''' <summary>
    ''' Returned by the project's Name getter. It stays empty unless a test sets it.
    ''' </summary>
    Private ProjectName As String = ""

    Public Sub New()
        Dim ui As New PWDBFake(GetType(IPACTwareUIKernel), GetType(IPACTwareWindowCollection), GetType(IPACTwareWindow))
        ' Calls OnLoad on the passed events object straight away, so work the database starts
        ' there finishes before ShowProgressWindow returns.
        ui.Calls("ShowProgressWindow") = Function(a) As Object
                                             CType(a(0), IPACTwareWindowEvents).OnLoad(CType(ui.Obj(), IPACTwareWindow))
                                             Return "key"
                                         End Function
        ' The second argument is recorded as the message text.
        ui.Calls("ShowMessageBox") = Function(a) Add(Messages, a(1))
        Dim plant As New PWDBFake(GetType(IPACTwarePlant3), GetType(IPACTwarePlantInt3))
        plant.Calls("CreatePlantNodeFromBlob") = Function(a) Add(Created, a(0))
        ' A lookup succeeds only for an id whose "id/..." blob was created earlier. After
        ' "{R}/caption" is created, GetPlantNode("{R}") returns a fresh node fake while
        ' GetPlantNode("{C}") still returns Nothing.
        plant.Calls("GetPlantNode") = Function(a) If(Created.Exists(Function(c) c.StartsWith(CStr(a(0)) & "/")), New PWDBFake(GetType(IPACTwarePlantNode3)).Obj(), Nothing)
        Dim project As New PWDBFake(GetType(IPACTwareProject))
        ' Reads ProjectName when called, so a value the test sets later still applies.
        project.Calls("get_Name") = Function(a) ProjectName
        With Kernel.Calls
            .Add("UserInterface", Function(a) ui.Obj())
            .Add("get_Plant", Function(a) plant.Obj())
            .Add("Project", Function(a) project.Obj())
            .Add("get_id", Function(a) "{KERNEL}")
            .Add("NewProject", Function(a) Add(Events, "new " & CStr(a(0))))
            ' Every kernel interface named Add shares this entry. Only the two-argument form is
            ' recorded, as an error, by its second argument.
            .Add("Add", Function(a) If(a.Length = 2, Add(Errors, a(1)), Nothing))
        End With
        ' Initialise runs with the kernel fake before the event sink is registered.
        Assert.True(CType(Db, IPACTwareDatabaseInt).Initialise(CType(Kernel.Obj(), IPACTwareKernel)))
        Dim sink As New PWDBFake(GetType(IPACTwareDatabaseEvents), GetType(IPACTwareDescriptor))
        sink.Calls("get_id") = Function(a) "{SINK}"
        ' The load and save callbacks record their first argument, the file name, after a prefix.
        sink.Calls("OnLoadData") = Function(a) Add(Events, "load " & CStr(a(0)))
        sink.Calls("OnSaveData") = Function(a) Add(Events, "save " & CStr(a(0)))
        CType(Db, IPACTwareDatabase).AddEventSink(CType(sink.Obj(), IPACTwareDatabaseEvents))
    End Sub

    ''' <summary>
    ''' Returns True so that Boolean members answered by this helper report success.
    ''' </summary>
    Private Shared Function Add(list As List(Of String), item As Object) As Object
        list.Add(CStr(item))
        Return True
    End Function

    ''' <summary>A persistent node; its data is "id/caption". Plant node, or project node of device {DEV}.</summary>
    Private Function Node(id As String, parent As Object, Optional device As Boolean = False) As Object
        ' A node implements IPACTwareProjectNode only when device is True; otherwise
        ' IPACTwareDescriptor is simply listed twice.
        Dim n As New PWDBFake(GetType(IPACTwareDescriptor), GetType(IPACTwarePersistentData), If(device, GetType(IPACTwareProjectNode), GetType(IPACTwareDescriptor)))
        n.Calls("get_id") = Function(a) id
        n.Calls("get_typ") = Function(a) If(device, PACTwareEnumObjectTyp.ID_PWPROJECTNODE, PACTwareEnumObjectTyp.ID_PLANTVIEWNODE)
        n.Calls("GetData") = Function(a) id & "/caption"
        ' A node without a parent reports the kernel as its parent. For that reason a root's
        ' ParentNode attribute is written as "{KERNEL}".
        n.Calls("get_ParentNode") = Function(a) If(parent, Kernel.Obj())
        ' The node's catalogue object yields a device whose id is "{DEV}". The single-node test
        ' expects this id as BaseNodeTypeId.
        Dim dev As New PWDBFake(GetType(IPACTwareDevice), GetType(IPACTwareDescriptor))
        Dim cat As New PWDBFake(GetType(IPACTwareCatalogueNode))
        dev.Calls("get_id") = Function(a) "{DEV}"
        cat.Calls("get_DeviceObject") = Function(a) dev.Obj()
        n.Calls("get_CatalogueObject") = Function(a) cat.Obj()
        Return n.Obj()
    End Function

    ''' <summary>
    ''' Loads the file, then runs the asynchronous action "ref". OnEndAction reports the outcome in
    ''' its second argument. If the action never ends, ended stays Nothing and the equality check
    ''' fails.
    ''' </summary>
    Private Function Open(file As String) As Boolean
        Dim ended As Boolean? = Nothing
        Dim ev As New PWDBFake(GetType(IPACTwareAsyncActionEvents))
        ev.Calls("OnEndAction") = Function(a) As Object
                                      ended = CBool(a(1))
                                      Return Nothing
                                  End Function
        ' LoadData is expected to succeed even for unreadable files. Failure shows only in the
        ' result of the action.
        Assert.True(CType(Db, IPACTwareDatabaseInt).LoadData(file))
        Dim result = CType(Db, IPACTwareAsyncActionProvider).StartAction("ref", CType(ev.Obj(), IPACTwareAsyncActionEvents))
        Assert.Equal(result, ended)
        Return result
    End Function

    ''' <summary>
    ''' Registers the nodes in the order given, then writes them. With no nodes it writes an empty
    ''' project.
    ''' </summary>
    Private Function Save(file As String, ParamArray nodes() As Object) As Boolean
        For Each n In nodes
            CType(Db, IPACTwareDatabase).AddPersistentObject(CType(n, IPACTwareDescriptor))
        Next
        Return CType(Db, IPACTwareDatabaseInt).SaveData(file)
    End Function

    ''' <summary>
    ''' Both save orders must give the same result: parents are created before children.
    ''' </summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub SavedProjectOpensParentsFirst(childFirst As Boolean)
        Dim root = Node("{R}", Nothing)
        Dim child = Node("{C}", root)
        Dim grandchild = Node("{G}", child)
        Dim file = IO.Path.Combine(Dir, "plant.PW4")
        Assert.True(If(childFirst, Save(file, grandchild, child, root), Save(file, root, child, grandchild)))
        Assert.True(Open(file))
        Assert.Equal({"{R}/caption", "{C}/caption", "{G}/caption"}, Created)
        ' The save, new-project and load events arrive in this order, each carrying the file name.
        Assert.Equal({"save " & file, "new " & file, "load " & file}, Events)
        Assert.Empty(Messages)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub TemplateLeavesTheProjectUnnamed()
        Dim file = IO.Path.Combine(Dir, "base.tpw")
        Assert.True(Save(file, Node("{R}", Nothing)))
        Assert.True(Open(file))
        ' A template starts a new project named after the file but loads with an empty name.
        Assert.Equal({"new " & file, "load "}, Events)
        Assert.Equal({"{R}/caption"}, Created)
    End Sub

    <Fact>
    Public Sub SingleNodeIsAddedWithItsParentOrReplaced()
        ' SaveSingleProjectNode writes into the file named by the project, so the project file is
        ' first saved empty under that name.
        ProjectName = IO.Path.Combine(Dir, "single.PW4")
        Assert.True(Save(ProjectName))
        Dim parent = Node("{P}", Nothing, True)
        Dim child = Node("{C}", parent, True)
        Assert.True(CType(Db, IPACTwareDatabaseInt).SaveSingleProjectNode(CType(child, IPACTwareProjectNode)))
        ' Saving the same child twice still leaves two nodes: the parent is added once and the
        ' child replaces its earlier entry.
        Assert.True(CType(Db, IPACTwareDatabaseInt).SaveSingleProjectNode(CType(child, IPACTwareProjectNode)))
        Dim doc As New Xml.XmlDocument
        doc.Load(ProjectName)
        Dim nodes = doc.SelectNodes("PACTwareProject/ProjectNodes/ProjectNode")
        Assert.Equal(2, nodes.Count)
        Assert.Equal({"{P}", "{KERNEL}", "{DEV}", "{C}", "{P}"}, {nodes(0).Attributes("NodeId").Value, nodes(0).Attributes("ParentNode").Value,
                     nodes(0).Attributes("BaseNodeTypeId").Value, nodes(1).Attributes("NodeId").Value, nodes(1).Attributes("ParentNode").Value})
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub LoaderIsPickedByExtension()
        ' The creator id is the database's own id, and the data "old" is what the plant receives
        ' on success.
        Dim text = "<PACTwareProject><PACTware CreatorId=""" & CType(Db, IPACTwareDescriptor).id & """ Version=""2""/><ProjectNodes>" &
                   "<ProjectNode NodeId=""{R}"" NodeTypeId=""11"" ParentNode=""{KERNEL}""><NodeData Data=""old""/></ProjectNode></ProjectNodes></PACTwareProject>"
        IO.File.WriteAllText(IO.Path.Combine(Dir, "old.pw3"), text)
        IO.File.WriteAllText(IO.Path.Combine(Dir, "old.PW4"), text)
        ' The same text loads from a .pw3 file but is refused from a .PW4 file with a single
        ' message.
        Assert.True(Open(IO.Path.Combine(Dir, "old.pw3")))
        Assert.Equal({"old"}, Created)
        Assert.False(Open(IO.Path.Combine(Dir, "old.PW4")))
        Assert.Single(Messages)
        Assert.Contains("alten Version", Messages(0))
    End Sub

    <Fact>
    Public Sub UnreadableOrForeignFilesAreReportedNotThrown()
        Dim file = IO.Path.Combine(Dir, "bad.PW4")
        ' A plain-text file with the .PW extension.
        Dim access = IO.Path.Combine(Dir, "older.PW")
        Dim foreign = IO.Path.Combine(Dir, "foreign.PW4")
        IO.File.WriteAllText(file, "no xml")
        IO.File.WriteAllText(access, "no database")
        IO.File.WriteAllText(foreign, "<PACTwareProject><PACTware CreatorId=""{OTHER}"" Version=""3""/><ProjectNodes/></PACTwareProject>")
        Assert.False(Open(file))
        Assert.False(Open(access))
        ' Each unreadable file produces one message that names it.
        Assert.Equal(2, Messages.Count)
        Assert.Contains(file, Messages(0))
        Assert.Contains(access, Messages(1))
        ' A file from another creator fails too. None of the three failures raises events or
        ' reaches the error handler.
        Assert.False(Open(foreign))
        Assert.Empty(Events)
        Assert.Empty(Errors)
    End Sub
End Class
