// Stand-in for vendor DTMs (FDT 1.2 device drivers from device makers, which can't be had here).
// Shared part: the device types the stand-in DTMs offer, the FDT 1.2 XML they answer in (as the frame's parsers
// in 014 read it: default namespace = "x", prefixes fdt: and appId: declared on the root), and the DTM base class
// (IDtm, IDtm2, IDtmInformation(2), IDtmParameter, IDtmActiveXInformation, IDtmApplication, UCOMIPersistStreamInit) keeping
// the parameter values of its data set.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Jigfdt.COMInterop;
using Jigfdt.Fdt100;

namespace StandInDtms
{
    /// <summary>XML and protocol helpers.</summary>
    public static class X
    {
        public const string Hart = "036D1498-387B-11D4-86E1-00E0987270B9";
        public const string Fdt = "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"";
        public static string Escape(string s) => SecurityElement.Escape(s ?? "");
        public static string Root(string schema, string body, string attrs = "") =>
            "<?xml version=\"1.0\"?><FDT xmlns=\"x-schema:" + schema + "\" " + Fdt + attrs + ">" + body + "</FDT>";
        public static string HartRoot(string body) => Root("FDTHARTCommunicationSchema.xml", body);
        public static XmlDocument Doc(string xml) { var d = new XmlDocument(); d.LoadXml(xml); return d; }
        public static XmlDocument TryDoc(string xml) { try { return Doc(xml); } catch (Exception) { return null; } }
        public static XmlElement El(XmlNode n, string local) => n?.SelectSingleNode(".//*[local-name()='" + local + "']") as XmlElement;
        public static IEnumerable<XmlElement> Els(XmlNode n, string local) =>
            n == null ? Enumerable.Empty<XmlElement>() : n.SelectNodes(".//*[local-name()='" + local + "']").Cast<XmlElement>();
        public static string At(XmlElement e, string local)
        {
            if (e != null) foreach (XmlAttribute a in e.Attributes) if (a.LocalName == local && a.Prefix != "xmlns") return a.Value;
            return null;
        }
        public static string CommError(XmlNode d) => At(El(d, "CommunicationError"), "communicationError") ?? "no answer";
        /// <summary>functionId of a function call (any prefix), or def when there is none.</summary>
        public static int FunctionId(string call, int def)
        {
            int id;
            return int.TryParse(TryDoc(call)?.SelectSingleNode("//@*[local-name()='functionId']")?.Value, out id) ? id : def;
        }
        public static string FunctionCall(int id) => "<?xml version=\"1.0\"?><FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" " +
            "xmlns:func=\"x-schema:DTMFunctionsSchema.xml\"><FDTFunctionCall func:functionId=\"" + id + "\"/></FDT>";
        public static string Hex(string s) => BitConverter.ToString(Encoding.UTF8.GetBytes(s ?? "")).Replace("-", "");
        public static string Unhex(string h)
        {
            var b = new byte[(h ?? "").Length / 2];
            for (int i = 0; i < b.Length; i++) b[i] = Convert.ToByte(h.Substring(2 * i, 2), 16);
            return Encoding.UTF8.GetString(b);
        }
        public static double Num(string s) => double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture);
        public static string NewId() => Guid.NewGuid().ToString().ToUpper();
        public static bool IsHart(string protocolId) => string.Equals((protocolId ?? "").Trim('{', '}'), Hart, StringComparison.OrdinalIgnoreCase);
        /// <summary>FDT callbacks come after the call returns where a message loop runs (the program); else at once.</summary>
        public static void Post(Action a)
        {
            var sc = SynchronizationContext.Current;
            if (sc != null && Application.MessageLoop) sc.Post(_ => a(), null); else a();
        }
    }

    /// <summary>A parameter: "Name=Default", "Name=Default#" (number) or "Name=Default|A,B,C" (choice).</summary>
    public class ParamDef
    {
        public readonly string Name, Default; public readonly string[] Choices; public readonly bool Numeric;
        public ParamDef(string prefix, string spec)
        {
            string[] p = spec.Split('|'), nv = p[0].Split('=');
            Name = prefix + nv[0]; Numeric = nv[1].EndsWith("#"); Default = nv[1].TrimEnd('#');
            if (p.Length > 1) Choices = p[1].Split(',');
        }
        public string Check(string v)
        {
            double d;
            if (Choices != null && Array.IndexOf(Choices, v) < 0) return Name + ": '" + v + "' is not one of " + string.Join(", ", Choices);
            if (Numeric && !double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return Name + ": '" + v + "' is not a number";
            return null;
        }
    }

    /// <summary>A device type a DTM offers (channel parameters are named "Channel/Name").</summary>
    public class DeviceType
    {
        public readonly string Name, Info, Classification, CommunicationType, Version, Date = "2024-05-01";
        public readonly int HartId, DefaultAddress; public readonly string[] Channels;
        public readonly List<ParamDef> Params = new List<ParamDef>();
        public DeviceType(string name, string info, string classification, string commType, int hartId, int defaultAddress,
                          string version, string[] specs, string[] channels, string[] channelSpecs = null)
        {
            Name = name; Info = info; Classification = classification; CommunicationType = commType; HartId = hartId;
            DefaultAddress = defaultAddress; Version = version; Channels = channels;
            Params.AddRange(specs.Select(s => new ParamDef("", s)));
            foreach (var c in channels) Params.AddRange((channelSpecs ?? new string[0]).Select(s => new ParamDef(c + "/", s)));
        }
        public ParamDef Def(string name) => Params.FirstOrDefault(p => p.Name == name);
        /// <summary>The fdt:DtmDeviceType element (DTMInformation, parameters).</summary>
        public string Xml() => "<fdt:DtmDeviceType deviceTypeInformation=\"" + X.Escape(Info) + "\" classificationId=\"" + Classification + "\">" +
            "<fdt:VersionInformation name=\"" + X.Escape(Name) + "\" vendor=\"" + DtmBase.Vendor + "\" version=\"" + Version + "\" date=\"" + Date + "\"/>" +
            "<fdt:BusCategories><fdt:BusCategory busCategory=\"" + X.Hart + "\" busCategoryName=\"HART\">" +
            "<fdt:CommunicationTypeEntry communicationType=\"" + CommunicationType + "\"/></fdt:BusCategory></fdt:BusCategories></fdt:DtmDeviceType>";
    }

    public static class DeviceTypes
    {
        public static readonly DeviceType Modem = new DeviceType("StandIn HART Modem", "Serial HART modem (primary or secondary master) with one HART loop",
            "dtmSpecific", "supported", 0, 0, "1.0.0.0", new[] { "Port=COM1", "MasterType=Primary|Primary,Secondary", "Retries=3#" }, new[] { "HART loop" });
        public static readonly DeviceType Pressure = new DeviceType("StandIn Pressure Transmitter", "HART pressure transmitter, 4..20 mA",
            "pressure", "required", 1, 0, "1.1.0.0", new[] { "Unit=bar|bar,mbar,psi,kPa", "LowerRange=0#", "UpperRange=10#", "Damping=1#", "Simulation=Off|Off,On,Failure" }, new string[0]);
        public static readonly DeviceType Temperature = new DeviceType("StandIn Temperature Transmitter", "HART temperature transmitter with two sensor inputs",
            "temperature", "required", 2, 1, "2.0.0.0", new[] { "Unit=°C|°C,°F,K", "LowerRange=0#", "UpperRange=100#", "Simulation=Off|Off,On,Failure" },
            new[] { "Sensor 1", "Sensor 2" }, new[] { "SensorType=Pt100|Pt100,Pt1000,TC Type K", "Connection=3-wire|2-wire,3-wire,4-wire" });
        public static readonly DeviceType[] All = { Modem, Pressure, Temperature };
    }

    public class ChannelCollection : IFdtChannelCollection
    {
        readonly List<IFdtChannel> list = new List<IFdtChannel>();
        public void Add(IFdtChannel c) => list.Add(c);
        public int Count => list.Count;
        public IFdtChannel Item(object index) => list[Convert.ToInt32(index) - 1];
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    /// <summary>A channel of a DTM; its path is "systemTag/name", the frame names the channel node after name.</summary>
    public abstract class DtmChannel : IFdtChannel
    {
        public readonly DtmBase Dtm; public readonly string Name;
        protected DtmChannel(DtmBase dtm, string name) { Dtm = dtm; Name = name; }
        public string GetChannelPath() => Dtm.SystemTag + "/" + Name;
    }

    public abstract class DtmBase : IDtm, IDtm2, IDtmInformation, IDtmInformation2, IDtmParameter, IDtmActiveXInformation, IDtmApplication, UCOMIPersistStreamInit
    {
        public const string Vendor = "StandIn Devices";
        public readonly DeviceType Type;
        public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
        public readonly ChannelCollection Channels = new ChannelCollection();
        public string SystemTag = "", Tag = "", GuiLabel = "", LastMessage = "";
        public int Address; public bool Online;
        public IFdtContainer Container;
        protected string DataSetState = "default"; protected bool Unsaved, Synced, DeviceDiffers;
        /// <summary>Raised when values or the online state change (the UI refreshes).</summary>
        public event Action Changed;
        protected abstract string DtmName { get; }
        protected virtual string DtmVersion => "1.0.2.0";
        public string Label => GuiLabel != "" ? GuiLabel : Tag != "" ? Tag : Type.Name;
        static string DocumentPath => Path.Combine(Path.GetDirectoryName(typeof(DtmBase).Assembly.Location), "StandInDtms.htm");

        protected DtmBase(DeviceType type) { Type = type; InitNew(); Unsaved = false; }
        public IFdtChannelCollection GetChannels() => Channels;

        protected void Events(Action<IDtmEvents> call) { var e = Container as IDtmEvents; if (e != null) X.Post(() => call(e)); }
        protected void Raise() => Changed?.Invoke();
        protected void Error(string text) { LastMessage = text; Events(e => e.OnErrorMessage(SystemTag, text)); Raise(); }
        protected void SetOnline(bool on)
        {
            Online = on; Raise();
            Events(e => e.OnOnlineStateChanged(SystemTag, on)); Events(e => e.OnFunctionChanged(SystemTag));
        }
        /// <summary>The data set changed (fromDevice: by an upload, so it equals the device again).</summary>
        protected void Modified(bool notifyFrame, bool fromDevice = false)
        {
            DataSetState = "allDataLoaded"; Unsaved = true;
            if (fromDevice) { Synced = true; DeviceDiffers = false; } else if (Synced) DeviceDiffers = true;
            Raise();
            if (notifyFrame) Events(e => e.OnParameterChanged(SystemTag, ParametersXml()));
        }

        /// <summary>Checks a full set of values: each against its definition, and the measuring range.</summary>
        public string Check(IDictionary<string, string> vals)
        {
            foreach (var kv in vals)
            {
                var d = Type.Def(kv.Key);
                string err = d == null ? "Unknown parameter " + kv.Key : d.Check(kv.Value);
                if (err != null) return err;
            }
            string lo, hi;
            if (vals.TryGetValue("LowerRange", out lo) && vals.TryGetValue("UpperRange", out hi) && X.Num(lo) >= X.Num(hi))
                return "LowerRange must be below UpperRange";
            return null;
        }

        /// <summary>Edit from the DTM's own UI: checked, under the frame's data set lock, then the frame is told.</summary>
        public string Edit(IDictionary<string, string> vals)
        {
            var merged = new Dictionary<string, string>(Values);
            foreach (var kv in vals) merged[kv.Key] = kv.Value;
            string err = Check(merged);
            if (err != null) return err;
            if (Container != null && !Container.LockDataSet(SystemTag)) return "The frame did not lock the data set.";
            foreach (var kv in vals) Values[kv.Key] = kv.Value;
            Container?.UnlockDataSet(SystemTag);
            Modified(true);
            Container?.SaveRequest(SystemTag);
            return null;
        }

        /// <summary>Asks through the frame (IFdtDialog); returns the button, or def without a frame.</summary>
        protected string Dialog(string type, string buttons, string def, string text)
        {
            var d = Container as IFdtDialog;
            if (d == null) return def;
            string r = d.UserDialog(SystemTag, X.Root("DTMUserMessageSchema.xml", "<FDTUserMessage title=\"" + X.Escape(DtmName) + "\" messageType=\"" + type +
                "\" messageButtons=\"" + buttons + "\" messageDefault=\"" + def + "\"><TextLine fdt:string=\"" + X.Escape(text) + "\"/></FDTUserMessage>"));
            return X.At(X.El(X.TryDoc(r), "FDTUserMessage"), "resultMessage") ?? def;
        }

        /// <summary>Asks the frame to open this DTM's UI for the function (1 offline, 2 online parameterization).</summary>
        public bool RequestUi(int functionId) => (Container as IFdtActiveX)?.OpenActiveXControlRequest(SystemTag, X.FunctionCall(functionId)) == true;

        // ---- IDtm / IDtm2
        public bool Config(string userInfo) => true;
        public bool Environment(string systemTag, IFdtContainer container) { SystemTag = systemTag; Container = container; return true; }
        public bool Environment2(string systemTag, IFdtContainer container, string frameInfo) => Environment(systemTag, container);
        public bool InitNew(string deviceType)
        {
            var doc = X.TryDoc(deviceType);
            string name = X.At(X.El(X.El(doc, "DtmDeviceType"), "VersionInformation"), "name");
            if (name != null && name != Type.Name) return false;
            InitNew();
            return true;
        }
        public bool InvokeFunctionRequest(string invokeId, string functionCall)
        {
            int fid = X.FunctionId(functionCall, 0);
            if (fid != 10) return Invoke(invokeId, fid);
            X.Post(() =>
            {
                bool ok = Dialog("messageQuestion", "buttonsYesNo", "buttonYes", "Reset all parameters of " + Label + " to their defaults?") == "buttonYes";
                if (ok) { foreach (var p in Type.Params) Values[p.Name] = p.Default; Modified(true); }
                Events(e => e.OnInvokedFunctionFinished(invokeId, ok));
            });
            return true;
        }
        protected virtual bool Invoke(string invokeId, int functionId) => false;
        public bool PrepareToDelete() => !Online;
        public bool PrepareToRelease()
        {
            foreach (var id in apps.Keys.ToList()) ExitApplication(id); // its own application windows close with it
            Events(e => e.OnPreparedToRelease(SystemTag));
            return true;
        }
        public virtual bool PrepareToReleaseCommunication() { Events(e => e.OnPreparedToReleaseCommunication(SystemTag)); return true; }
        public bool PrivateDialogEnabled(bool enabled) => true;
        public virtual bool ReleaseCommunication() => true;
        public abstract bool SetCommunication(IFdtCommunication communication);
        /// <summary>
        /// The language id is ignored, so every text of this stub stays in English. A DTM that
        /// follows FDT switches its user interface to the language the frame sets.
        /// </summary>
        public bool SetLanguage(int languageId) => true;
        public bool SetSystemGuiLabel(string systemGuiLabel)
        {
            GuiLabel = X.At(X.El(X.TryDoc(systemGuiLabel), "SystemGuiLabel"), "systemGuiLabel") ?? GuiLabel;
            Raise();
            return true;
        }
        public string GetFunctions(string operationState)
        {
            bool hart = Type.HartId != 0;
            var sb = new StringBuilder("<Functions>").Append(Std(1, "fdtOfflineParameterize", true));
            if (hart) sb.Append(Std(2, "fdtOnlineParameterize", Online));
            sb.Append("<Functions label=\"Device functions\" fdt:name=\"deviceFunctions\">").Append(Fn(10, "Reset to defaults", true))
                .Append("<Function functionId=\"12\" label=\"Values overview\" hasGUI=\"1\" fdt:name=\"f12\"><Status enabled=\"1\"/></Function>");
            if (hart) sb.Append("<Function label=\"\"><Status separator=\"1\"/></Function>").Append(Fn(11, "Read device status", Online));
            sb.Append("</Functions><Document label=\"Manual\" path=\"" + X.Escape(DocumentPath) + "\"><MimeType mime-type=\"text/html\"/></Document></Functions>");
            return FunctionsXml(sb.ToString(), 1);
        }
        public static string FunctionsXml(string functions, int defaultId) => X.Root("DTMFunctionsSchema.xml", functions,
            " xmlns:appId=\"x-schema:FDTApplicationIdSchema.xml\" defaultFunctionId=\"" + defaultId + "\"");
        public static string Std(int id, string appId, bool enabled) => "<StandardFunction functionId=\"" + id + "\"><appId:ApplicationId applicationId=\"" +
            appId + "\"/><Status enabled=\"" + (enabled ? 1 : 0) + "\"/></StandardFunction>";
        static string Fn(int id, string label, bool enabled) => "<Function functionId=\"" + id + "\" label=\"" + label + "\" hasGUI=\"0\" fdt:name=\"f" + id +
            "\"><Status enabled=\"" + (enabled ? 1 : 0) + "\"/></Function>";

        // ---- IDtmInformation(2), IDtmActiveXInformation
        public string GetInformation() => X.Root("DTMInformationSchema.xml", "<DtmInfo><fdt:VersionInformation name=\"" + X.Escape(DtmName) + "\" vendor=\"" + Vendor +
            "\" version=\"" + DtmVersion + "\" date=\"" + Type.Date + "\"/><FDTVersion major=\"1\" minor=\"2\" release=\"1\" build=\"0\"/><DtmDeviceTypes>" +
            Type.Xml() + "</DtmDeviceTypes></DtmInfo>");
        public string GetDeviceIdentificationInformation(string request, string protocolId) => Type.HartId == 0 || !X.IsHart(protocolId) ? "" :
            X.Root("DTMDeviceTypeIdentSchema.xml", "<DeviceTypeIdentification busCategory=\"" + X.Hart + "\" manufacturerId=\"0x60\" deviceType=\"0x" +
            Type.HartId.ToString("X2") + "\" deviceTypeName=\"" + X.Escape(Type.Name) + "\"/>");
        public string GetActiveXProgId(string functionCall)
        {
            int f = X.FunctionId(functionCall, 1);
            return f == 1 || (f == 2 && Type.HartId != 0) ? ParameterUi.ProgIdName : "";
        }

        // ---- IDtmApplication: function 12 ("Values overview") is a window of the DTM's own, outside the frame
        readonly Dictionary<string, Form> apps = new Dictionary<string, Form>();
        public bool StartApplication(string invokeId, string functionCall, string windowTitle)
        {
            if (X.FunctionId(functionCall, 0) != 12 || apps.ContainsKey(invokeId)) return false;
            var f = new Form { Text = windowTitle + " - " + DtmName, Width = 360, Height = 260 };
            f.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill,
                Text = string.Join(System.Environment.NewLine, Values.Select(kv => kv.Key + " = " + kv.Value)) });
            f.FormClosed += (s, e) => AppClosed(invokeId);
            apps[invokeId] = f; f.Show();
            return true;
        }
        public bool ExitApplication(string invokeId)
        {
            Form f;
            if (!apps.TryGetValue(invokeId, out f)) return false;
            AppClosed(invokeId);
            f.Dispose(); // not Close: Mono ignores Close on a form disabled by a modal window of the frame
            return true;
        }
        void AppClosed(string invokeId) { if (apps.Remove(invokeId)) Events(ev => ev.OnApplicationClosed(invokeId)); }

        // ---- IDtmParameter
        public string ParametersXml(string extra = "")
        {
            var sb = new StringBuilder("<DtmDevice fdt:tag=\"" + X.Escape(Tag) + "\">");
            if (Type.HartId != 0) sb.Append("<BusInformation><SlaveAddress slaveAddress=\"" + Address + "\"/></BusInformation>");
            sb.Append("<Parameters>");
            foreach (var p in Type.Params) sb.Append("<Parameter name=\"" + X.Escape(p.Name) + "\" value=\"" + X.Escape(Values[p.Name]) + "\"/>");
            sb.Append("</Parameters></DtmDevice>").Append(Type.Xml()).Append(extra);
            return X.Root("DTMParameterSchema.xml", sb.ToString(), " fdt:dataSetState=\"" + DataSetState + "\" fdt:storageState=\"" +
                (Unsaved ? "transient" : "persistent") + "\"" + (DeviceDiffers ? " fdt:modifiedInDevice=\"1\"" : ""));
        }
        /// <summary>Takes tag, address and parameters of a parameter document; all or nothing.</summary>
        protected string Apply(XmlDocument d)
        {
            var dev = X.El(d, "DtmDevice");
            if (dev == null) return "No DtmDevice in the parameter document";
            int addr = Address;
            string a = X.At(X.El(dev, "SlaveAddress"), "slaveAddress") ?? X.At(X.El(dev, "MasterSlaveBus"), "busAddress");
            if (a != null && (!int.TryParse(a, out addr) || addr < 0 || addr > 63)) return "Invalid address " + a;
            var merged = new Dictionary<string, string>(Values);
            foreach (var p in X.Els(dev, "Parameter")) merged[X.At(p, "name") ?? ""] = X.At(p, "value") ?? "";
            string err = Check(merged);
            if (err != null) return err;
            foreach (var kv in merged) Values[kv.Key] = kv.Value;
            Address = addr; Tag = X.At(dev, "tag") ?? Tag;
            return null;
        }
        public string GetParameters(string parameterPath) => parameterPath == "FDT" || parameterPath == "" ? ParametersXml() : "";
        public bool SetParameters(string parameterPath, string xmlDocument)
        {
            var d = X.TryDoc(xmlDocument);
            if (d == null || Apply(d) != null) return false;
            Modified(false);
            return true;
        }

        // ---- UCOMIPersistStreamInit: the parameter document (plus SaveExtra), length-prefixed UTF-8
        protected virtual string SaveExtra() => "";
        protected virtual void LoadExtra(XmlDocument d) { }
        protected virtual void InitExtra() { }
        public void InitNew()
        {
            foreach (var p in Type.Params) Values[p.Name] = p.Default;
            Address = Type.DefaultAddress; Tag = ""; DataSetState = "default"; Unsaved = true; Synced = DeviceDiffers = false;
            InitExtra();
        }
        public void Save(UCOMIStream stream, bool clearDirty)
        {
            byte[] b = Encoding.UTF8.GetBytes(ParametersXml(SaveExtra()));
            stream.Write(BitConverter.GetBytes(b.Length), 4, IntPtr.Zero);
            stream.Write(b, b.Length, IntPtr.Zero);
            if (clearDirty) Unsaved = false;
        }
        public void Load(UCOMIStream stream)
        {
            var d = X.Doc(Encoding.UTF8.GetString(ReadBytes(stream, BitConverter.ToInt32(ReadBytes(stream, 4), 0))));
            string err = Apply(d);
            if (err != null) throw new InvalidDataException(err);
            LoadExtra(d);
            DataSetState = X.At(d.DocumentElement, "dataSetState") ?? "allDataLoaded";
            Synced = DeviceDiffers = X.At(d.DocumentElement, "modifiedInDevice") != null;
            Unsaved = false;
        }
        static byte[] ReadBytes(UCOMIStream s, int n)
        {
            var b = new byte[n]; IntPtr cnt = Marshal.AllocHGlobal(4);
            try
            {
                for (int got = 0, r; got < n; got += r)
                {
                    var chunk = new byte[n - got];
                    Marshal.WriteInt32(cnt, 0);
                    s.Read(chunk, n - got, cnt);
                    if ((r = Marshal.ReadInt32(cnt)) <= 0) throw new EndOfStreamException("DTM data set too short");
                    Array.Copy(chunk, 0, b, got, r);
                }
            }
            finally { Marshal.FreeHGlobal(cnt); }
            return b;
        }
    }
}
