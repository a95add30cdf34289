// Stand-in for vendor DTMs (FDT 1.2 device drivers from device makers, which can't be had here).
// The DTMs' user interface: a .NET UserControl (own ProgId) the frame hosts for a DTM function (IDtmActiveXControl:
// offline or online parameterization) or a channel (IFdtChannelActiveXControl(2)). It edits the DTM's parameter
// values; online it reads them from and writes them to the device. Open/close requests go to the frame.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Jigfdt.Fdt100;

namespace StandInDtms
{
    [ComVisible(true), ProgId(ProgIdName), Guid("AE0AE072-394B-48DA-8C54-D35117AC746E")]
    public class ParameterUi : UserControl, IDtmActiveXControl, IFdtChannelActiveXControl, IFdtChannelActiveXControl2
    {
        public const string ProgIdName = "StandIn.ParameterUi";
        DtmBase dtm; DtmChannel channel; string invokeId; bool online;
        readonly Label head = new Label { Dock = DockStyle.Top, Height = 40 };
        readonly Label message = new Label { Dock = DockStyle.Bottom, Height = 36, ForeColor = Color.DarkRed };
        readonly TableLayoutPanel grid = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, AutoScroll = true };
        readonly FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 34, FlowDirection = FlowDirection.RightToLeft };
        readonly Dictionary<string, Control> editors = new Dictionary<string, Control>();
        readonly List<Button> onlineButtons = new List<Button>();

        public ParameterUi()
        {
            Size = new Size(460, 320);
            Controls.AddRange(new Control[] { grid, buttons, message, head });
        }

        public bool Init(string invokeId, string functionCall, IDtm dtm) => Bind(dtm as DtmBase, null, invokeId, X.FunctionId(functionCall, 1) == 2);
        public bool Init(string invokeId, IFdtChannel channel) => Bind((channel as DtmChannel)?.Dtm, channel as DtmChannel, invokeId, false);
        /// <summary>
        /// The function call passed in is dropped, so every channel function opens the same offline
        /// editor; a vendor DTM gets that argument so it can open the view for the function that
        /// was asked for.
        /// </summary>
        public bool Init2(string invokeId, string functionCall, IFdtChannel channel) => Init(invokeId, channel);
        public bool PrepareToRelease()
        {
            if (dtm != null) dtm.Changed -= OnChanged;
            return true;
        }

        bool Bind(DtmBase d, DtmChannel ch, string id, bool onl)
        {
            if (d == null) return false;
            dtm = d; channel = ch; invokeId = id; online = onl;
            string prefix = ch == null ? "" : ch.Name + "/";
            foreach (var p in d.Type.Params.Where(p => ch == null ? !p.Name.Contains("/") : p.Name.StartsWith(prefix)))
            {
                grid.Controls.Add(new Label { Text = p.Name.Substring(prefix.Length), AutoSize = true, Anchor = AnchorStyles.Left | AnchorStyles.Top, Margin = new Padding(3, 6, 3, 0) });
                var c = p.Choices == null ? (Control)new TextBox { Width = 220 } : new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 220 };
                (c as ComboBox)?.Items.AddRange(p.Choices);
                editors[p.Name] = c;
                grid.Controls.Add(c);
            }
            Add("Close", RequestClose);
            var apply = Add(online ? "Apply and write" : "Apply", Apply);
            if (online) { onlineButtons.Add(apply); onlineButtons.Add(Add("Read from device", () => Transfer(true))); }
            if (ch == null && d.Type.HartId != 0)
                Add(online ? "Offline parameters..." : "Online parameters...", () => { if (!dtm.RequestUi(online ? 1 : 2)) Show("The frame did not open the window."); });
            d.Changed += OnChanged;
            ShowValues();
            if (online && d.Online) Transfer(true);
            return true;
        }
        Button Add(string text, Action click)
        {
            var b = new Button { Text = text, AutoSize = true };
            b.Click += (s, e) => click();
            buttons.Controls.Add(b);
            return b;
        }
        void OnChanged() { if (IsHandleCreated && InvokeRequired) BeginInvoke((Action)ShowValues); else ShowValues(); }
        void Show(string text) { if (IsHandleCreated && InvokeRequired) BeginInvoke((Action)(() => message.Text = text)); else message.Text = text; }
        void ShowValues()
        {
            head.Text = dtm.Label + (channel == null ? "" : " - " + channel.Name) + Environment.NewLine + (online ? "Online" : "Offline") +
                " parameterization, device " + (dtm.Online ? "online" : "offline");
            foreach (var kv in editors)
                if (kv.Value is ComboBox cb) cb.SelectedItem = dtm.Values[kv.Key]; else kv.Value.Text = dtm.Values[kv.Key];
            foreach (var b in onlineButtons) b.Enabled = dtm.Online;
        }
        void Apply()
        {
            string err = dtm.Edit(editors.ToDictionary(kv => kv.Key, kv => kv.Value.Text));
            Show(err ?? "Applied.");
            if (err == null && online) Transfer(false);
        }
        void Transfer(bool upload)
        {
            Show(upload ? "Reading from the device..." : "Writing to the device...");
            if (!((DeviceDtm)dtm).Transfer(upload, ok => Show(!ok ? "Transfer failed: " + dtm.LastMessage : upload ? "Read from the device." : "Written to the device.")))
                Show("The device is not online or busy.");
        }
        void RequestClose()
        {
            bool ok = channel == null ? (dtm.Container as IFdtActiveX)?.CloseActiveXControlRequest(invokeId) == true
                                      : (dtm.Container as IFdtActiveX2)?.CloseChannelActiveXControlRequest(invokeId) == true;
            if (!ok) Show("The frame did not close the window.");
        }
    }
}
