/*
 * Defines ScanFake, the RealProxy fake used by all three test files, and tests the HART, PROFIBUS
 * and FDT scan components. A ScanFake accepts a cast to any interface given to its constructor.
 * Invoke answers a call by name from Calls, then from Equals and GetHashCode, then from property
 * setters and getters over Props, and otherwise with a default. The HART test links a device to
 * its channel and comm DTM, and that DTM's channel answers connect, transaction and disconnect at
 * once through the callback given at connect. The FDT test answers through the observer the
 * component registers. The PROFIBUS mapping is reached by reflection.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Xml;
using Jigfdt.Fdt100;
using PWDiagnosisScanComponent;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace CSTests
{
    /// <summary>Test-side fake: any set of interfaces; members answer from Calls (by name), properties from Props, else default.</summary>
    public class ScanFake : RealProxy, IRemotingTypeInfo
    {
        /// <summary>
        /// Keyed by method name alone, so all overloads of a name share one entry. A "get_X" entry
        /// here takes precedence over Props["X"].
        /// </summary>
        public readonly Dictionary<string, Func<object[], object>> Calls = new Dictionary<string, Func<object[], object>>();
        /// <summary>
        /// Keyed by property name without the get_ or set_ prefix; a setter stores its last
        /// argument here.
        /// </summary>
        public readonly Dictionary<string, object> Props = new Dictionary<string, object>();
        private readonly Type[] mTypes;
        /// <summary>
        /// The proxy is built over MarshalByRefObject; CanCastTo then lets it stand for each listed
        /// interface.
        /// </summary>
        public ScanFake(params Type[] types) : base(typeof(MarshalByRefObject)) { mTypes = types; }
        public object Obj => GetTransparentProxy();
        public T As<T>() => (T)GetTransparentProxy();
        /// <summary>
        /// A cast succeeds only if the target type is assignable from a listed type, so a node
        /// built without a diagnosis interface cannot be cast to one.
        /// </summary>
        public bool CanCastTo(Type t, object o) => Array.Exists(mTypes, x => t.IsAssignableFrom(x));
        /// <summary>
        /// Required by IRemotingTypeInfo; nothing here reads it.
        /// </summary>
        public string TypeName { get; set; }
        public override IMessage Invoke(IMessage msg)
        {
            var m = (IMethodCallMessage)msg; var rt = ((MethodInfo)m.MethodBase).ReturnType; object ret = null;
            // Checks run in order: Calls, then Equals and GetHashCode, then set_, then get_ with a
            // stored value. Any other call gives a default for value types and null otherwise.
            if (Calls.TryGetValue(m.MethodName, out var f)) ret = f(m.Args);
            else if (m.MethodName == "Equals") ret = ReferenceEquals(m.Args[0], Obj);
            else if (m.MethodName == "GetHashCode") ret = GetHashCode();
            else if (m.MethodName.StartsWith("set_")) Props[m.MethodName.Substring(4)] = m.Args[m.ArgCount - 1];
            else if (m.MethodName.StartsWith("get_") && Props.TryGetValue(m.MethodName.Substring(4), out var v)) ret = v;
            else if (rt.IsValueType && rt != typeof(void)) ret = Activator.CreateInstance(rt);
            // A void method returns null even when a Calls entry produced a value, such as the
            // delegate from an add_ lambda.
            return new ReturnMessage(rt == typeof(void) ? null : ret, null, 0, m.LogicalCallContext, m);
        }
        /// <summary>
        /// Item is one-based, so Item(1) gives nodes[0]; with no arguments Count is 0.
        /// </summary>
        public static IPACTwareProjectNodeCollection Nodes(params object[] nodes)
        {
            var c = new ScanFake(typeof(IPACTwareProjectNodeCollection));
            c.Calls["get_Count"] = a => nodes.Length;
            c.Calls["Item"] = a => nodes[Convert.ToInt32(a[0]) - 1];
            return c.As<IPACTwareProjectNodeCollection>();
        }
        /// <summary>
        /// Every Add call, of any overload, is joined with spaces into the log and returns true, so
        /// tests can search the log for message text.
        /// </summary>
        public static ScanFake Kernel(List<string> log) {
            var k = new ScanFake(typeof(IPACTwareKernel), typeof(IPACTwareAction), typeof(IPACTwareErrorHandler), typeof(IPACTwareLog), typeof(IPACTwareLog3), typeof(IPACTwareDiagnosis));
            k.Calls["Add"] = a => { log.Add(string.Join(" ", a)); return true; };
            return k;
        }
    }

    public class PWDiagnosisScanComponentTests
    {
        /// <summary>
        /// Each reply appends a body and the closing tag to this opening element.
        /// </summary>
        private const string Fdt = "<FDT xmlns=\"x-schema:T.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">";
        private readonly List<string> Log = new List<string>();
        private readonly List<IOnDiagnosisUpdateEventArgs> Updates = new List<IOnDiagnosisUpdateEventArgs>();
        /// <summary>
        /// Holds, in order, the connect request's third and fourth arguments joined by a space,
        /// then the transaction text, then the disconnect text.
        /// </summary>
        private readonly List<string> Requests = new List<string>();

        /// <summary>HART device below channel "Ch1" of a comm DTM; the channel answers each request at once.</summary>
        private bool RunHart(string parameters, string statusAttr)
        {
            var device = new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareProjectNodeDiagnosis), typeof(IPACTwareDescriptor));
            var channelNode = new ScanFake(typeof(IPACTwareProjectNode));
            var commNode = new ScanFake(typeof(IPACTwareProjectNode));
            var dtm = new ScanFake(typeof(IDtmParameter)); var commDtm = new ScanFake(typeof(IDtmChannel));
            var channels = new ScanFake(typeof(IFdtChannelCollection)); var channel = new ScanFake(typeof(IFdtChannel), typeof(IFdtCommunication));
            device.Calls["get_Parents"] = a => ScanFake.Nodes(channelNode.Obj);
            device.Calls["GetObjectPointer"] = a => dtm.Obj;
            dtm.Calls["GetParameters"] = a => parameters;
            // The channel node carries the channel type and tag Ch1; the comm DTM's only channel
            // reports the path Comm/Ch1.
            channelNode.Props["Typ"] = PACTwareEnumProjectNodeTyp.ID_CHANNEL; channelNode.Props["Tagname"] = "Ch1";
            channelNode.Calls["get_Parents"] = a => ScanFake.Nodes(commNode.Obj);
            commNode.Calls["GetObjectPointer"] = a => commDtm.Obj;
            commDtm.Calls["GetChannels"] = a => channels.Obj;
            channels.Calls["get_Count"] = a => 1;
            channels.Calls["GetEnumerator"] = a => new[] { channel.Obj }.GetEnumerator();
            channel.Calls["GetChannelPath"] = a => "Comm/Ch1";
            // Set at connect and reused for the transaction and disconnect replies; a transaction
            // before any connect would find it null.
            IFdtCommunicationEvents cb = null;
            channel.Calls["ConnectRequest"] = a => { Requests.Add(a[2] + " " + a[3]); cb = (IFdtCommunicationEvents)a[0];
                // The reply gives communicationReference R1, which the transaction request must
                // then carry.
                cb.OnConnectResponse((string)a[1], Fdt + "<ConnectResponse communicationReference=\"R1\"/></FDT>"); return true; };
            channel.Calls["TransactionRequest"] = a => { Requests.Add((string)a[1]);
                // An empty statusAttr gives a Status element without deviceStatus.
                cb.OnTransactionResponse((string)a[0], Fdt + "<DataExchangeResponse><Status " + statusAttr + "/></DataExchangeResponse></FDT>"); return true; };
            channel.Calls["DisconnectRequest"] = a => { Requests.Add((string)a[1]); cb.OnDisconnectResponse((string)a[0], Fdt + "</FDT>"); return true; };
            // The component is used through a Clone of a new instance, not through the instance
            // itself.
            var hart = (IPACTwareDiagnosisKernel)new DiagnosisScanComponentHart().Clone();
            hart.OnUpdateDeviceDiagnosisState += (s, e) => Updates.Add(e);
            Assert.True(hart.Initialize(device.As<IPACTwareProjectNode>(), ScanFake.Kernel(Log).As<IPACTwareKernel>()));
            return hart.UpdateDeviceDiagnosis();
        }

        /// <summary>
        /// Tag TT1 and slave address 5 come back as the tag and shortAddress of the connect
        /// request.
        /// </summary>
        private const string Params = Fdt + "<DtmDevice fdt:tag=\"TT1\"><BusInformation><SlaveAddress slaveAddress=\"5\"/></BusInformation></DtmDevice></FDT>";

        /// <summary>
        /// 129 is 128+1 and 145 is 128+16+1; both still give FAILURE, although 1 and 16 alone give
        /// OUT_OF_SPECIFICATION and CHECK_FUNCTION. With no deviceStatus the scan still returns
        /// true but reports NOT_SUPPORTED with Success false.
        /// </summary>
        [Theory]
        [InlineData("deviceStatus=\"0\"", S.DIAGNOSIS_ACTIVE)]
        [InlineData("deviceStatus=\"1\"", S.OUT_OF_SPECIFICATION)]
        [InlineData("deviceStatus=\"16\"", S.CHECK_FUNCTION)]
        [InlineData("deviceStatus=\"128\"", S.FAILURE)]
        [InlineData("deviceStatus=\"129\"", S.FAILURE)]
        [InlineData("deviceStatus=\"145\"", S.FAILURE)]
        [InlineData("", S.NOT_SUPPORTED)]
        public void HartScanMapsDeviceStatusByteToState(string status, S expected)
        {
            Assert.True(RunHart(Params, status));
            // The first request starts with a fixed identifier and a space, followed by the
            // connect XML.
            Assert.StartsWith("036D1498-387B-11D4-86E1-00E0987270B9 ", Requests[0]);
            Assert.Contains("<ConnectRequest fdt:tag=\"TT1\"><ShortAddress shortAddress=\"5\"/>", Requests[0]);
            Assert.Contains("commandNumber=\"0\" communicationReference=\"R1\"", Requests[1]);
            var e = Assert.Single(Updates);
            Assert.Equal(expected, e.State);
            Assert.Equal(expected != S.NOT_SUPPORTED, e.Success);
            // The component also writes the state to the node: the fake stores it through
            // set_State and returns it through get_State.
            Assert.Equal(expected, e.Node.State);
        }

        [Fact]
        public void HartScanWithoutSlaveAddressSendsNoConnect()
        {
            // Without a slave address the scan returns false before sending any request, and it
            // logs a message naming slaveAddress.
            Assert.False(RunHart(Params.Replace(" slaveAddress=\"5\"", ""), "deviceStatus=\"0\""));
            Assert.Empty(Requests);
            Assert.Contains(Log, l => l.Contains("slaveAddress"));
        }

        [Fact]
        public void XmlUtilMissingAttributeIsMinValue()
        {
            var d = new XmlDocument(); d.LoadXml("<a x=\"12\"/>");
            Assert.Equal(12, XmlUtil.GetAttributeValueAsInt32(d.DocumentElement, "x"));
            // int.MinValue marks both a missing attribute and a null element.
            Assert.Equal(int.MinValue, XmlUtil.GetAttributeValueAsInt32(d.DocumentElement, "y"));
            Assert.Equal(int.MinValue, XmlUtil.GetAttributeValueAsInt32(null, "x"));
        }

        /// <summary>
        /// Each string of eight hex digits goes unchanged to the non-public method; the table gives
        /// only the state expected for each one.
        /// </summary>
        [Theory]
        [InlineData("00000000", S.DIAGNOSIS_ACTIVE)]
        [InlineData("01000000", S.FAILURE)]
        [InlineData("04000000", S.MAINTENANCE_REQUIRED)]
        [InlineData("00080000", S.CHECK_FUNCTION)]
        [InlineData("00000100", S.FAILURE)]
        [InlineData("00000200", S.MAINTENANCE_REQUIRED)]
        [InlineData("00000400", S.CHECK_FUNCTION)]
        [InlineData("00000800", S.OUT_OF_SPECIFICATION)]
        public void ProfibusDiagnosisOctetsMapToState(string diagnosis, S expected)
        {
            // The method is private to the component, so it is reached by reflection on a new
            // instance.
            var m = typeof(DiagnosisScanComponentProfibus).GetMethod("GetDiagnosisState", BindingFlags.NonPublic | BindingFlags.Instance);
            Assert.Equal(expected, m.Invoke(new DiagnosisScanComponentProfibus(), new object[] { diagnosis }));
        }

        [Fact]
        public void ClonesKeepTheLanguage()
        {
            // The object is created without running its constructor; it only has to serve as an
            // identity to compare.
            var lang = (PWUtil4.clsLanguage)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(PWUtil4.clsLanguage));
            var field = typeof(DiagnosisScanComponentBase).GetField("mMainLanguage", BindingFlags.NonPublic | BindingFlags.Instance);
            // Assert.Same requires each Clone to pass on this very language instance, not a copy.
            foreach (var c in new DiagnosisScanComponentBase[] { new DiagnosisScanComponentHart(lang), new DiagnosisScanComponentProfibus(lang), new DiagnosisScanComponentFdt(lang) })
                Assert.Same(lang, field.GetValue(c.Clone()));
        }

        [Fact]
        public void FdtScanReadsDeviceStateItem()
        {
            // The node itself answers item-list and read requests, besides being the node to scan.
            var node = new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareProjectNodeDiagnosis), typeof(IPACTwareProjectNodeDiagnosisFdt), typeof(IPACTwareDescriptor));
            IDtmSingleDeviceDataAccessEvents cb = null;
            // Responses go back through the observer the component registers here.
            node.Calls["AddObjectCallbackObserver"] = a => { cb = (IDtmSingleDeviceDataAccessEvents)a[0]; return true; };
            // Both items have semanticId DeviceState, but only DS has applicationDomain PACTware,
            // and the read at 414 must select DS.
            node.Calls["ItemListRequest"] = a => { cb.OnItemListResponse((string)a[0], Fdt + "<DtmItemInfoList>" +
                "<DtmItemInfo fdt:id=\"X\"><fdt:SemanticInformation semanticId=\"DeviceState\" applicationDomain=\"Other\"/></DtmItemInfo>" +
                "<DtmItemInfo fdt:id=\"DS\"><fdt:SemanticInformation semanticId=\"DeviceState\" applicationDomain=\"PACTware\"/></DtmItemInfo></DtmItemInfoList></FDT>"); return true; };
            // The read answers with number 4 and a timestamp; the update must report
            // OUT_OF_SPECIFICATION and this timestamp.
            node.Calls["ReadRequest"] = a => { Requests.Add((string)a[0]); cb.OnReadResponse((string)a[1], Fdt + "<DtmItemList><DtmItem>" +
                "<fdt:Variant><fdt:NumberData number=\"4\"/></fdt:Variant><TimeStamp fdt:time=\"2024-01-02T03:04:05\"/></DtmItem></DtmItemList></FDT>"); return true; };
            // A null language is accepted by the constructor and by Clone.
            var fdt = (IPACTwareDiagnosisKernel)new DiagnosisScanComponentFdt(null).Clone();
            fdt.OnUpdateDeviceDiagnosisState += (s, e) => Updates.Add(e);
            Assert.True(fdt.Initialize(node.As<IPACTwareProjectNode>(), ScanFake.Kernel(Log).As<IPACTwareKernel>()));
            Assert.True(fdt.UpdateDeviceDiagnosis());
            Assert.Contains("<DtmItemSelection fdt:id=\"DS\"/>", Assert.Single(Requests));
            var e2 = Assert.Single(Updates);
            Assert.True(e2.Success);
            Assert.Equal(S.OUT_OF_SPECIFICATION, e2.State);
            Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5), e2.TimeStamp);
        }
    }
}
