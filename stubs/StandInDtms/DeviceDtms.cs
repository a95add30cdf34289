// Stand-in for vendor DTMs (FDT 1.2 device drivers from device makers, which can't be had here).
// The two HART device DTMs: a pressure transmitter and a temperature transmitter with two sensor channels.
// Online they talk through the parent channel's IFdtCommunication (ConnectRequest, TransactionRequest,
// DisconnectRequest) to the simulated device the communication DTM holds at their address; upload and download
// read and write each parameter there (command 128 read, 129 write; command 0 answers identity and status).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Jigfdt.Fdt100;

namespace StandInDtms
{
    public abstract class DeviceDtm : DtmBase, IDtmOnlineParameter, IDtmSingleDeviceDataAccess, IFdtCommunicationEvents
    {
        IFdtCommunication comm;
        string commRef, connectId, disconnectId, busyId;
        bool releasing, busy, cancel;
        readonly Dictionary<string, Action<bool, int, string>> pending = new Dictionary<string, Action<bool, int, string>>();
        readonly HashSet<string> cancelled = new HashSet<string>();
        protected DeviceDtm(DeviceType type) : base(type) { }

        // ---- connection to the device through the parent channel
        public override bool SetCommunication(IFdtCommunication communication)
        {
            if (communication == null) return false;
            comm = communication; connectId = X.NewId();
            if (comm.ConnectRequest(this, connectId, X.Hart, X.HartRoot("<ConnectRequest fdt:tag=\"" + X.Escape(Tag) + "\"><ShortAddress shortAddress=\"" +
                Address + "\"/></ConnectRequest>"))) return true;
            comm = null;
            return false;
        }
        public void OnConnectResponse(string invokeId, string response)
        {
            if (invokeId != connectId) return;
            var d = X.TryDoc(response);
            commRef = X.At(X.El(d, "ConnectResponse"), "communicationReference");
            if (commRef == null) { Error("Connect to address " + Address + " failed: " + X.CommError(d)); return; }
            Exchange(0, null, (ok, status, name) =>
            {
                // The simulated device answers command 0 with the device type's name, and that
                // name is compared with Type.Name here. A real HART device answers command 0 with
                // numeric manufacturer and device type codes and sends no name.
                if (ok && name == Type.Name) { SetOnline(true); return; }
                Error(ok ? "The device at address " + Address + " is a " + name + ", not a " + Type.Name + "." : name);
                Disconnect();
            });
        }
        bool Disconnect()
        {
            if (commRef != null && comm.DisconnectRequest(disconnectId = X.NewId(), X.HartRoot("<DisconnectRequest communicationReference=\"" + commRef + "\"/>")))
                return true;
            Lost(null);
            return false;
        }
        public override bool PrepareToReleaseCommunication()
        {
            releasing = true;
            if (Disconnect()) return true;
            releasing = false;
            return base.PrepareToReleaseCommunication();
        }
        public override bool ReleaseCommunication()
        {
            if (commRef != null) comm.Abort(commRef);
            Lost(null); comm = null;
            return true;
        }
        public void OnDisconnectResponse(string invokeId, string response)
        {
            if (invokeId != disconnectId) return;
            Lost(null);
            if (releasing) { releasing = false; Events(e => e.OnPreparedToReleaseCommunication(SystemTag)); }
        }
        public void OnAbort(string communicationReference) { if (communicationReference == commRef) Lost("The HART connection was aborted."); }
        void Lost(string error)
        {
            commRef = null;
            var calls = pending.Values.ToList(); pending.Clear();
            foreach (var cb in calls) cb(false, 0, "The connection was closed.");
            if (Online) SetOnline(false);
            if (error != null) Error(error);
        }

        /// <summary>One HART command; cb(ok, device status, answer data or error text).</summary>
        protected void Exchange(int command, string data, Action<bool, int, string> cb)
        {
            if (commRef == null) { cb(false, 0, "The device is not online."); return; }
            string id = X.NewId();
            pending[id] = cb;
            string req = X.HartRoot("<DataExchangeRequest commandNumber=\"" + command + "\" communicationReference=\"" + commRef + "\">" +
                (data == null ? "" : "<CommunicationData byteArray=\"" + X.Hex(data) + "\"/>") + "</DataExchangeRequest>");
            if (!comm.TransactionRequest(id, req) && pending.Remove(id)) cb(false, 0, "The HART channel refused the request.");
        }
        public void OnTransactionResponse(string invokeId, string response)
        {
            Action<bool, int, string> cb;
            if (!pending.TryGetValue(invokeId, out cb)) return;
            pending.Remove(invokeId);
            var d = X.TryDoc(response); var st = X.El(d, "Status"); int status;
            if (st == null || !int.TryParse(X.At(st, "deviceStatus"), out status)) cb(false, 0, X.CommError(d));
            else cb(true, status, X.Unhex(X.At(X.El(d, "CommunicationData"), "byteArray")));
        }

        // ---- upload / download
        /// <summary>Reads (upload) or writes (download) every parameter from/to the device; done(success).</summary>
        public bool Transfer(bool upload, Action<bool> done, string invokeId = "")
        {
            if (!Online || busy) return false;
            busy = true; cancel = false; busyId = invokeId;
            var names = Type.Params.Select(p => p.Name).ToList(); var got = new Dictionary<string, string>();
            Action<int> step = null;
            step = i =>
            {
                if (cancel || i == names.Count)
                {
                    busy = false;
                    if (cancel) { done(false); return; }
                    if (upload) { foreach (var kv in got) Values[kv.Key] = kv.Value; Modified(true, true); }
                    else { Synced = true; DeviceDiffers = false; Raise(); Events(e => e.OnParameterChanged(SystemTag, ParametersXml())); }
                    done(true);
                    return;
                }
                string n = names[i];
                Exchange(upload ? 128 : 129, upload ? n : n + "=" + Values[n], (ok, status, v) =>
                {
                    if (!ok) { busy = false; Error(v); done(false); return; }
                    if (upload) got[n] = v;
                    step(i + 1);
                });
            };
            step(0);
            return true;
        }
        public bool UploadRequest(string invokeId, string parameterPath) => Transfer(true, ok => Events(e => e.OnUploadFinished(invokeId, ok)), invokeId);
        public bool DownloadRequest(string invokeId, string parameterPath) => Transfer(false, ok => Events(e => e.OnDownloadFinished(invokeId, ok)), invokeId);
        public bool CancelAction(string invokeId) => busy && invokeId == busyId && (cancel = true);

        // ---- device state: function "Read device status" and single device data access (item DeviceState)
        static int DiagnosisState(int status) => (status & 0x80) != 0 ? 3 : (status & 0x10) != 0 ? 7 : (status & 0x01) != 0 ? 4 : 0;
        static readonly Dictionary<int, string> StateText = new Dictionary<int, string> { { 0, "ok" }, { 3, "failure" }, { 4, "out of specification" }, { 7, "function check" } };
        protected override bool Invoke(string invokeId, int functionId)
        {
            if (functionId != 11 || !Online) return false;
            Exchange(0, null, (ok, status, v) =>
            {
                Dialog(ok ? "messageInformation" : "messageExclamation", "buttonsOk", "buttonOk",
                       ok ? "Device status of " + Label + ": 0x" + status.ToString("X2") + " (" + StateText[DiagnosisState(status)] + ")" : v);
                Events(e => e.OnInvokedFunctionFinished(invokeId, ok));
            });
            return true;
        }
        IDtmSingleDeviceDataAccessEvents DataEvents => Container as IDtmSingleDeviceDataAccessEvents;
        // The semantic id and application domain are the ones the frame's diagnosis scan (012) asks for.
        public bool ItemListRequest(string invokeId)
        {
            var ev = DataEvents;
            if (ev == null) return false;
            X.Post(() => ev.OnItemListResponse(invokeId, X.Root("DTMItemListSchema.xml", "<DtmItemInfoList><DtmItemInfo fdt:id=\"DeviceState\" " +
                "fdt:name=\"Device state\"><fdt:SemanticInformation semanticId=\"DeviceState\" applicationDomain=\"PACTware\"/></DtmItemInfo></DtmItemInfoList>")));
            return true;
        }
        public bool ReadRequest(string invokeId, string itemSelectionList)
        {
            var ev = DataEvents;
            if (ev == null || !X.Els(X.TryDoc(itemSelectionList), "DtmItemSelection").Any(e => X.At(e, "id") == "DeviceState")) return false;
            cancelled.Remove(invokeId);
            Exchange(0, null, (ok, status, v) =>
            {
                if (cancelled.Remove(invokeId)) return;
                string xml = X.Root("DTMItemListSchema.xml", "<DtmItemList><DtmItem fdt:id=\"DeviceState\">" + (ok ? "<fdt:Variant><fdt:NumberData number=\"" +
                    DiagnosisState(status) + "\"/></fdt:Variant>" : "<ItemError><fdt:CommunicationError communicationError=\"" + X.Escape(v) + "\"/></ItemError>") +
                    "<TimeStamp fdt:time=\"" + DateTime.Now.ToString("s") + "\"/></DtmItem></DtmItemList>");
                X.Post(() => ev.OnReadResponse(invokeId, xml));
            });
            return true;
        }
        public bool CancelRequest(string invokeId) { cancelled.Add(invokeId); return true; }
    }

    [ComVisible(true), ProgId(ProgIdName), Guid("4581ACDA-A15D-4157-AE62-8707351DC7BE")]
    public class PressureTransmitterDtm : DeviceDtm
    {
        public const string ProgIdName = "StandIn.PressureTransmitterDtm";
        public PressureTransmitterDtm() : base(DeviceTypes.Pressure) { }
        protected override string DtmName => "StandIn Pressure Transmitter DTM";
    }

    [ComVisible(true), ProgId(ProgIdName), Guid("9705DFEB-AD7C-45CB-B8AC-705568052103")]
    public class TemperatureTransmitterDtm : DeviceDtm, IDtmChannel
    {
        public const string ProgIdName = "StandIn.TemperatureTransmitterDtm";
        public TemperatureTransmitterDtm() : base(DeviceTypes.Temperature)
        {
            for (int i = 0; i < Type.Channels.Length; i++) Channels.Add(new SensorChannel(this, Type.Channels[i], 100 * (i + 1) + 1));
        }
        protected override string DtmName => "StandIn Temperature Transmitter DTM";
        protected override string DtmVersion => "2.150.1.0";
    }

    /// <summary>A sensor input: its parameters ("Sensor n/...") are edited in its own parameter window.</summary>
    public class SensorChannel : DtmChannel, IFdtChannelActiveXInformation
    {
        readonly int functionId;
        public SensorChannel(DtmBase dtm, string name, int functionId) : base(dtm, name) { this.functionId = functionId; }
        public string GetChannelActiveXProgId(string functionCall) => X.FunctionId(functionCall, functionId) == functionId ? ParameterUi.ProgIdName : "";
        public string GetChannelFunctions(string operationState) =>
            DtmBase.FunctionsXml("<Functions>" + DtmBase.Std(functionId, "fdtOfflineParameterize", true) + "</Functions>", functionId);
    }
}
