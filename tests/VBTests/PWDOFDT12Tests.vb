Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The FDT device object driven as the kernel drives it: a fake kernel whose catalogue holds the nodes a test made.</summary>
<Collection("PWUtil4 globals")>
Public Class PWDOFDT12Tests
    Implements IDisposable
    ''' <summary>
    ''' The collection attribute keeps this class from running in parallel with other classes in
    ''' "PWUtil4 globals". Both fakes are set up through Calls and handed out as Proxy.
    ''' </summary>
    Private ReadOnly Kernel As New PWFake
    Private ReadOnly Catalogue As New PWFake
    ''' <summary>
    ''' Kernel-side calls in order. Dispose rejects any entry starting with "error".
    ''' </summary>
    Private ReadOnly Calls As New List(Of String)
    ''' <summary>
    ''' The kernel catalogue's contents. Catalogue Item is 1-based, so Item(1) returns Cats(0).
    ''' </summary>
    Private ReadOnly Cats As New List(Of IPACTwareCatalogueNode)
    ''' <summary>
    ''' Nodes announced through OnCreateNode, keyed by id. The project collection's Item answers
    ''' from here and returns Nothing for unknown ids.
    ''' </summary>
    Private ReadOnly Nodes As New Dictionary(Of String, IPACTwareProjectNode)
    Private ReadOnly Pwdo As IPACTwareDeviceInt = New PWDO_FDT12.clsPWDO
    ''' <summary>
    ''' The node most recently announced by OnCreateNode. LoadDevice returns it.
    ''' </summary>
    Private Created As IPACTwareProjectNode
    ''' <summary>
    ''' Set by a test that terminates the object itself, so Dispose does not terminate it a second
    ''' time.
    ''' </summary>
    Private Terminated As Boolean

    Public Sub New()
        ' The registry PATH value points at the test directory before the device object is
        ' initialised.
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, "Software\PACTware\PACTware 4.0\", "", "PATH", AppDomain.CurrentDomain.BaseDirectory)
        Dim ui As New PWFake
        Dim db As New PWFake
        Dim sink As New PWFake
        Dim project As New PWFake
        Dim collection As New PWFake
        With Kernel.Calls
            .Add("UserInterface", Function(a) ui.Proxy)
            .Add("Database", Function(a) db.Proxy)
            .Add("get_Language", Function(a) &H409)
            .Add("Catalogue", Function(a) Catalogue.Proxy)
            .Add("Project", Function(a) project.Proxy)
            .Add("AddActionProvider", Function(a) Log("add provider"))
            .Add("RemoveActionProvider", Function(a) Log("remove provider"))
            ' The error handler logs its last argument with an "error" prefix, which Dispose then
            ' fails on.
            .Add("Add", Function(a) Log("error " & CStr(a(a.Length - 1))))
        End With
        project.Calls("get_Collection") = Function(a) collection.Proxy
        collection.Calls("Item") = Function(a) As Object
                                       Dim n As IPACTwareProjectNode = Nothing
                                       Nodes.TryGetValue(CStr(a(0)), n)
                                       Return n
                                   End Function
        Catalogue.Calls("get_Count") = Function(a) Cats.Count
        Catalogue.Calls("Item") = Function(a) Cats(CInt(a(0)) - 1)
        sink.Calls("get_id") = Function(a) "{SINK}"
        ' The second argument is the new node. It becomes Created and is stored under its id.
        sink.Calls("OnCreateNode") = Function(a) As Object
                                         Created = CType(a(1), IPACTwareProjectNode)
                                         Nodes(CType(Created, IPACTwareDescriptor).id) = Created
                                         Return Nothing
                                     End Function
        Assert.True(Pwdo.Initialise(CType(Kernel.Proxy, IPACTwareKernel)))
        ' The sink is added only after Initialise succeeds.
        CType(Pwdo, IPACTwareDevice2).AddEventSink(CType(sink.Proxy, IPACTwareDeviceEvents2))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Terminated Then Pwdo.Terminate()
        ' Runs after every test, so an exception reported to the kernel fails even a passing test.
        Assert.DoesNotContain(Calls, Function(c) c.StartsWith("error")) ' no exception reached the kernel's error handler
    End Sub

    Private Function Log(text As String) As Object
        Calls.Add(text)
        Return True
    End Function

    ''' <summary>A record as PWDataWriter writes it: header, version, then name/value pairs.</summary>
    Private Shared Function Blob(header As String, version As String, ParamArray values() As Object) As String
        ' Values come in name/value pairs, so an odd count throws on values(i + 1). Close runs
        ' before ToArray so all output is in the stream, which is then read as UTF-8 text.
        Using ms As New IO.MemoryStream
            Using w As New PWUtil4.Resources.PWDataWriter(ms, header, version)
                For i = 0 To values.Length - 1 Step 2
                    w.AddData(CStr(values(i)), values(i + 1))
                Next
                w.Close()
            End Using
            Return Text.Encoding.UTF8.GetString(ms.ToArray)
        End Using
    End Function

    ''' <summary>A catalogue node of class Std.Dtm, in the kernel's catalogue, needing protocol required (if any).</summary>
    Private Function AddCatalogueNode(name As String, Optional required As String = Nothing) As IPACTwareCatalogueNode
        ' With no required protocol, Nothing is written for both protocol fields.
        Dim cat = Pwdo.CreateCatalogueNodeFromBlob(Blob("CATALOGUENODE", "4", "Version", "4", "Name", name, "Vendor", "V", "Classname", "Std.Dtm",
                                                        "RequiredProtocol1", required, "RequiredProtocolName1", required))
        ' Added to Cats so the kernel's catalogue lists it.
        Cats.Add(cat)
        Return cat
    End Function

    ''' <summary>A device node loaded from project data (its DTM stays unloaded).</summary>
    Private Function LoadDevice(parent As IPACTwareDescriptor, id As String, ParamArray more() As Object) As IPACTwareProjectNode
        ' Extra pairs follow the fixed ones. The node's id comes from the id parameter.
        Dim data = Blob("NODE", "2", New Object() {"NodeType", "NODE", "Version", "2", "Name", "Sensor", "Vendor", "V", "Classname", "STD.DTM", "Id", id}.Concat(more).ToArray)
        ' A parent of Nothing creates a top-level node.
        Assert.True(Pwdo.CreateNodeFromBlob(parent, data))
        Return Created
    End Function

    <Fact>
    Public Sub InitialiseFollowsTheKernelAndTerminateDetaches()
        Assert.Equal(&H409, CType(Pwdo, IPACTwareDevice).Language)
        ' Initialise opens a frmGuiThreadAction form, and Terminate closes it.
        Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) TypeOf f Is PWDO_FDT12.frmGuiThreadAction)
        Pwdo.Terminate()
        Terminated = True
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form), Function(f) TypeOf f Is PWDO_FDT12.frmGuiThreadAction)
        ' Exactly one provider registration and one removal reach the kernel.
        Assert.Equal({"add provider", "remove provider"}, Calls)
    End Sub

    <Fact>
    Public Sub CatalogueNodeDataReadsBackEqual()
        Dim data = Blob("CATALOGUENODE", "4", "Version", "4", "Name", "Sensor", "Vendor", "V", "Classname", "Std.Dtm", "SupportedProtocol1", "{P1}",
                        "SupportedProtocolName1", "HART", "RequiredProtocol1", "{P2}", "RequiredProtocolName1", "PB", "FDTVersion", 2, "UploadDownload", False)
        Dim node = Pwdo.CreateCatalogueNodeFromBlob(data)
        ' Round trip: a node rebuilt from the first node's data must read the same.
        Dim again = Pwdo.CreateCatalogueNodeFromBlob(CType(node, IPACTwarePersistentData).GetData())
        For Each n In {node, again}
            ' Protocol lists are 1-based. Both nodes report the FDT version value 2 as SpecVersion
            ' "1.2.1".
            Assert.Equal({"Sensor", "V", "HART", "{P2}", "1.2.1"}, {n.Name, n.Vendor, n.SupportedProtocols.Item(1).Name, n.RequiredProtocols.Item(1).Id, CType(n, IPACTwareCatalogueNodeInfo).SpecVersion})
            Assert.False(n.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_UPLOAD)) ' follows the upload/download flag
            Assert.True(n.UseCaseSupported(PACTwareEnumDeviceUseCase.ID_CONNECT))
        Next
    End Sub

    <Fact>
    Public Sub ProjectNodeComesBackFromItsDataOnlyWithItsCatalogueEntry()
        AddCatalogueNode("Sensor")
        Dim addin As New PWFake
        addin.Calls("get_id") = Function(a) "{ADDIN}"
        ' Add-in data is keyed by the add-in descriptor's id, given here as DataId1 with Data1.
        Dim node = LoadDevice(Nothing, "{N1}", "Comment", "note", "Tagname", "TT1", "DataId1", "{ADDIN}", "Data1", "kept")
        Assert.Equal({"{N1}", "note", "TT1", "kept"}, {CType(node, IPACTwareDescriptor).id, node.Comment, node.Tagname, node.GetPersistentData(CType(addin.Proxy, IPACTwareDescriptor))})
        Dim data = CType(node, IPACTwarePersistentData).GetData()
        ' Cleared so that a stale node cannot satisfy the next check.
        Created = Nothing
        Assert.True(Pwdo.CreateNodeFromBlob(Nothing, data))
        Assert.Equal("kept", Created.GetPersistentData(CType(addin.Proxy, IPACTwareDescriptor)))
        ' The node data is text, so replacing the Name element's content points it at a catalogue
        ' entry that does not exist.
        Assert.False(Pwdo.CreateNodeFromBlob(Nothing, data.Replace(">Sensor<", ">Other<"))) ' no catalogue entry of that name
    End Sub

    <Fact>
    Public Sub DeviceIsAddedBelowAChannelOnlyWhenTheChannelOffersItsProtocol()
        AddCatalogueNode("Sensor")
        Dim device = LoadDevice(Nothing, "{N1}")
        ' A channel below the device that offers one protocol, {HART}.
        Assert.True(Pwdo.CreateNodeFromBlob(CType(device, IPACTwareDescriptor), Blob("CHANNEL", "2", "NodeType", "CHANNEL", "Id", "{C1}", "Name", "Ch1", "ProtocollId1", "{HART}", "Protocoll1", "HART")))
        Dim channel = Created
        Assert.Same(channel, device.Childs.Item(1))
        Assert.Equal({"Ch1", "{HART}"}, {channel.Caption, channel.CatalogueObject.SupportedProtocols.Item(1).Id})
        ' The catalogue entry requires {PB}, which the channel does not offer, so creation is
        ' refused.
        Assert.False(CType(Pwdo, IPACTwareDevice).CreateNode(channel, Nothing, AddCatalogueNode("PB device", "{PB}")))
        Assert.True(CType(Pwdo, IPACTwareDevice).CreateNode(channel, Nothing, AddCatalogueNode("HART device", "{HART}")))
        Assert.Equal("HART device", Created.CatalogueObject.Name)
        Assert.Same(channel, Created.Parents.Item(1))
    End Sub

    <Fact>
    Public Sub ChannelPathsNameTheDeviceTagAndItsChannel()
        AddCatalogueNode("Sensor")
        Dim device = LoadDevice(Nothing, "{N1}")
        Pwdo.CreateNodeFromBlob(CType(device, IPACTwareDescriptor), Blob("CHANNEL", "2", "NodeType", "CHANNEL", "Id", "{C1}", "Name", "Ch1"))
        LoadDevice(CType(Created, IPACTwareDescriptor), "{N2}")
        ' A separately built container still finds the nodes created through Pwdo, so it reads
        ' state shared with the device object.
        Dim topology = CType(New PWDO_FDT12.clsFDTContainer, Jigfdt.Fdt100.IFdtTopology)
        ' A channel path is the device id, a slash and the channel name. "{N1}/Ch2" names no
        ' existing channel and lists nothing.
        Assert.Contains("systemTag=""{N2}""", topology.GetChildNodes("{N1}", "{N1}/Ch1"))
        Assert.DoesNotContain("{N2}", topology.GetChildNodes("{N1}", "{N1}/Ch2"))
        Assert.Contains("systemTag=""{N1}""", topology.GetParentNodes("{N2}")) ' the device, not its channel
    End Sub

    <Fact>
    Public Sub SynchronizerRunsWorkInOrderOnItsOwnThreadAndPassesErrorsBack()
        Dim sync As New PWDO_FDT12.clsSynchronizer("test")
        Dim order As New List(Of Integer)
        ' BeginInvoke queues work without waiting, and Invoke waits for its own result. An order
        ' of 1, 2 shows the queued work ran first.
        sync.BeginInvoke(New Action(Of Integer)(AddressOf order.Add), 1)
        Dim ran = sync.Invoke(New Func(Of Integer, Threading.Thread)(Function(i)
                                                                       order.Add(i)
                                                                       Return Threading.Thread.CurrentThread
                                                                   End Function), 2)
        ' The work ran on the synchronizer's thread, not on the test thread.
        Assert.Same(sync.Thread, ran)
        Assert.Equal({1, 2}, order)
        ' An exception thrown inside the work reaches the caller of Invoke with its type kept.
        Assert.Throws(Of InvalidOperationException)(Sub() sync.Invoke(New Action(Sub() Throw New InvalidOperationException())))
        sync.Dispose()
    End Sub

    <Fact>
    Public Sub NodeWindowsFollowTheUserInterfaceType()
        AddCatalogueNode("Sensor")
        Dim ci = CType(LoadDevice(Nothing, "{N1}"), IPACTwareControlInformation)
        Assert.Equal("ctrlProperties", ci.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, ""))
        ' The edit window falls back to the properties control.
        Assert.Equal("ctrlProperties", ci.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_EDIT, "")) ' no DTM, so no editor of its own
        Assert.Equal("ctrlParameter", ci.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, "<FDT/>"))
        ' A "name##||##" prefix on the data selects the channel parameter control.
        Assert.Equal("ctrlChannelParameter", ci.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, "Ch1##||##<FDT/>"))
        ' The HIDECHANNEL marker in the data selects the show/hide channel handler.
        Assert.Equal("clsShowHideChannel", ci.GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_USERDEFINED, "####HIDECHANNEL####"))
    End Sub
End Class
