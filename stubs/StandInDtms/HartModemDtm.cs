// Stand-in for vendor DTMs (FDT 1.2 device drivers from device makers, which can't be had here).
// The HART communication DTM: a modem with one HART channel (IFdtCommunication, IFdtChannelSubTopology(2)).
// It holds the simulated HART loop (the devices at their short addresses, kept with its data set), carries the
// device DTMs' connect/transaction/disconnect requests to them and answers topology scans with them.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Jigfdt.Fdt100;

namespace StandInDtms
{
    [ComVisible(true), ProgId(ProgIdName), Guid("8819C1DC-A0DD-41C0-9567-41D891C56CA3")]
    public class HartModemDtm : DtmBase, IDtmChannel
    {
        public const string ProgIdName = "StandIn.HartModemDtm";
        /// <summary>The simulated devices on the loop.</summary>
        public readonly List<SimDevice> Devices = new List<SimDevice>();
        public bool Open;
        public HartModemDtm() : base(DeviceTypes.Modem) { Channels.Add(new HartChannel(this, Type.Channels[0])); }
        protected override string DtmName => "StandIn HART Modem DTM";
        HartChannel Loop => (HartChannel)Channels.Item(1);

        protected override void InitExtra()
        {
            Devices.Clear();
            Devices.Add(new SimDevice(DeviceTypes.Pressure, 0, "PT-101"));
            Devices.Add(new SimDevice(DeviceTypes.Temperature, 1, "TT-201"));
        }
        protected override string SaveExtra() => "<SimulatedDevices>" + string.Concat(Devices.Select(d => d.Xml())) + "</SimulatedDevices>";
        protected override void LoadExtra(XmlDocument d)
        {
            var loop = X.El(d, "SimulatedDevices");
            if (loop == null) return;
            Devices.Clear();
            Devices.AddRange(X.Els(loop, "SimulatedDevice").Select(SimDevice.From));
        }

        /// <summary>Root communication DTM: the frame connects it without a communication; it opens its port.</summary>
        public override bool SetCommunication(IFdtCommunication communication)
        {
            // Opening the port here only sets a flag and reports the DTM online, so it always
            // succeeds; a real HART modem DTM opens a serial or USB port and can fail when the
            // port is missing or busy.
            if (!Open) { Open = true; SetOnline(true); }
            return true;
        }
        public override bool PrepareToReleaseCommunication() { Close(); return base.PrepareToReleaseCommunication(); }
        public override bool ReleaseCommunication() { Close(); return true; }
        void Close()
        {
            if (!Open) return;
            Open = false; Loop.AbortAll(); SetOnline(false);
        }
    }

    public class HartChannel : DtmChannel, IFdtCommunication, IFdtChannelSubTopology, IFdtChannelSubTopology2
    {
        class Connection { public SimDevice Device; public IFdtCommunicationEvents Callback; }
        readonly Dictionary<string, Connection> connections = new Dictionary<string, Connection>();
        readonly List<string> children = new List<string>();
        public HartChannel(HartModemDtm dtm, string name) : base(dtm, name) { }
        HartModemDtm Modem => (HartModemDtm)Dtm;

        public string GetSupportedProtocols() => X.Root("DTMProtocolsSchema.xml", "<fdt:BusCategories><fdt:BusCategory busCategory=\"" + X.Hart +
            "\" busCategoryName=\"HART\"><fdt:CommunicationTypeEntry communicationType=\"supported\"/></fdt:BusCategory></fdt:BusCategories>");

        public bool ConnectRequest(IFdtCommunicationEvents callback, string invokeId, string protocolId, string request)
        {
            if (!Modem.Open || callback == null || !X.IsHart(protocolId)) return false;
            string a = X.At(X.El(X.TryDoc(request), "ShortAddress"), "shortAddress"), body;
            // A device is found only by matching its short address in the simulated list; no HART
            // frame goes out to a loop, as it would with a real modem.
            var dev = Modem.Devices.FirstOrDefault(d => d.Address.ToString() == a);
            if (dev == null) body = "<ConnectResponse><fdt:CommunicationError communicationError=\"No device answers at address " + X.Escape(a) + "\"/></ConnectResponse>";
            else
            {
                string r = X.NewId();
                connections[r] = new Connection { Device = dev, Callback = callback };
                body = "<ConnectResponse communicationReference=\"" + r + "\" fdt:tag=\"" + X.Escape(dev.Tag) + "\"/>";
            }
            X.Post(() => callback.OnConnectResponse(invokeId, X.HartRoot(body)));
            return true;
        }
        public bool TransactionRequest(string invokeId, string request)
        {
            var rq = X.El(X.TryDoc(request), "DataExchangeRequest");
            string r = X.At(rq, "communicationReference") ?? "", error; int cmd; Connection c;
            if (!connections.TryGetValue(r, out c) || !int.TryParse(X.At(rq, "commandNumber"), out cmd)) return false;
            string data = c.Device.Execute(cmd, X.Unhex(X.At(X.El(rq, "CommunicationData"), "byteArray")), out error);
            string body = "<DataExchangeResponse commandNumber=\"" + cmd + "\" communicationReference=\"" + r + "\">" + (error != null
                ? "<fdt:CommunicationError communicationError=\"" + X.Escape(error) + "\"/>"
                : "<Status deviceStatus=\"" + c.Device.Status + "\" communicationStatus=\"0\"/><CommunicationData byteArray=\"" + X.Hex(data) + "\"/>") +
                "</DataExchangeResponse>";
            X.Post(() => c.Callback.OnTransactionResponse(invokeId, X.HartRoot(body)));
            return true;
        }
        public bool DisconnectRequest(string invokeId, string request)
        {
            string r = X.At(X.El(X.TryDoc(request), "DisconnectRequest"), "communicationReference") ?? ""; Connection c;
            if (!connections.TryGetValue(r, out c)) return false;
            connections.Remove(r);
            X.Post(() => c.Callback.OnDisconnectResponse(invokeId, X.HartRoot("<DisconnectResponse communicationReference=\"" + r + "\"/>")));
            return true;
        }
        /// <summary>Takes the reference itself or an Abort document carrying it.</summary>
        public void Abort(string communicationReference)
        {
            string r = communicationReference ?? "";
            if (r.StartsWith("<")) r = X.At(X.El(X.TryDoc(r), "Abort"), "communicationReference") ?? "";
            connections.Remove(r);
        }
        /// <summary>The modem closes: every open connection is aborted.</summary>
        public void AbortAll()
        {
            var all = connections.ToList();
            connections.Clear();
            foreach (var kv in all) X.Post(() => kv.Value.Callback.OnAbort(kv.Key));
        }

        // ---- sub-topology: children below the loop, scan, addresses
        public bool ValidateAddChild(string childSystemTag) => children.Contains(childSystemTag) || children.Count < 16;
        public bool ValidateRemoveChild(string childSystemTag) => true;
        public void OnAddChild(string childSystemTag) { if (!children.Contains(childSystemTag)) children.Add(childSystemTag); }
        public void OnRemoveChild(string childSystemTag) => children.Remove(childSystemTag);
        /// <summary>
        /// The scan lists the simulated devices by address, with a fixed manufacturerId of 0x60 for
        /// all of them; a real modem DTM polls the loop and reports each device's own identity from
        /// its command 0 answer.
        /// </summary>
        public bool ScanRequest(string invokeId)
        {
            var ev = Dtm.Container as IDtmEvents;
            if (ev == null) return false;
            string xml = "<?xml version=\"1.0\"?><TopologyScan xmlns=\"x-schema:DTMTopologyScanSchema.xml\" " + X.Fdt + " channelPath=\"" +
                X.Escape(GetChannelPath()) + "\">" + string.Concat(Modem.Devices.OrderBy(d => d.Address).Select(d => "<Device fdt:tag=\"" + X.Escape(d.Tag) +
                "\" busAddress=\"" + d.Address + "\" deviceTypeName=\"" + X.Escape(d.Type.Name) + "\" manufacturerId=\"0x60\" deviceTypeId=\"0x" +
                d.Type.HartId.ToString("X2") + "\" deviceStatus=\"0x" + d.Status.ToString("X2") + "\"/>")) + "</TopologyScan>";
            X.Post(() => ev.OnScanResponse(invokeId, xml));
            return true;
        }
        /// <summary>Sets each listed child's address through its DTM's parameters (found through the frame's topology).</summary>
        public string SetChildrenAdresses(string deviceList)
        {
            var topo = Dtm.Container as IFdtTopology; var sb = new StringBuilder(); bool all = true;
            foreach (var dev in X.Els(X.TryDoc(deviceList), "Device"))
            {
                string tag = X.At(dev, "systemTag"), addr = X.At(X.El(dev, "BusAddress"), "busAddress"); bool ok = false;
                var dtm = topo?.GetDtmForSystemTag(tag);
                var p = dtm as IDtmParameter; var d = X.TryDoc(p?.GetParameters("FDT")); var sa = X.El(d, "SlaveAddress");
                if (sa != null && addr != null) { sa.SetAttribute("slaveAddress", addr); ok = p.SetParameters("FDT", d.OuterXml); }
                if (dtm != null) topo.ReleaseDtmForSystemTag(tag);
                all &= ok;
                sb.Append("<Device fdt:systemTag=\"" + X.Escape(tag) + "\" errorInfo=\"" + (ok ? "ok" : "failed") + "\"><BusAddressList><BusAddress fdt:busAddress=\"" +
                    X.Escape(addr) + "\"/></BusAddressList></Device>");
            }
            return X.Root("DTMDeviceListSchema.xml", "<DeviceList errorInfo=\"" + (all ? "ok" : "failed") + "\">" + sb + "</DeviceList>");
        }
    }

    /// <summary>A simulated HART device: its parameters and status live here (written by downloads).</summary>
    public class SimDevice
    {
        public readonly DeviceType Type; public readonly int Address; public readonly string Tag;
        public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public SimDevice(DeviceType type, int address, string tag)
        {
            Type = type; Address = address; Tag = tag;
            foreach (var p in type.Params) Values[p.Name] = p.Default;
        }
        /// <summary>HART device status: 0x10 (function check) while the output is simulated, 0x80 (malfunction) while a failure is.</summary>
        public int Status => !Values.TryGetValue("Simulation", out var s) ? 0 : s == "On" ? 0x10 : s == "Failure" ? 0x80 : 0;
        /// <summary>Command 0: identity (device type); 128: read "name"; 129: write "name=value".</summary>
        public string Execute(int command, string data, out string error)
        {
            // Command 0 here returns the device type's name as text, whereas a real HART device
            // answers command 0 with a binary identity record (manufacturer, device type,
            // revisions and other fields).
            error = null; string v; int eq = data.IndexOf('=');
            if (command == 0) return Type.Name;
            if (command == 128 && Values.TryGetValue(data, out v)) return v;
            if (command == 129 && eq > 0 && Values.ContainsKey(data.Substring(0, eq))) { Values[data.Substring(0, eq)] = data.Substring(eq + 1); return ""; }
            error = "Command " + command + " not accepted (" + data + ")";
            return "";
        }
        public string Xml() => "<SimulatedDevice type=\"" + X.Escape(Type.Name) + "\" address=\"" + Address + "\" tag=\"" + X.Escape(Tag) + "\">" +
            string.Concat(Values.Select(kv => "<Parameter name=\"" + X.Escape(kv.Key) + "\" value=\"" + X.Escape(kv.Value) + "\"/>")) + "</SimulatedDevice>";
        public static SimDevice From(XmlElement e)
        {
            var d = new SimDevice(DeviceTypes.All.First(t => t.Name == X.At(e, "type")), int.Parse(X.At(e, "address")), X.At(e, "tag"));
            foreach (var p in X.Els(e, "Parameter")) d.Values[X.At(p, "name")] = X.At(p, "value");
            return d;
        }
    }
}
