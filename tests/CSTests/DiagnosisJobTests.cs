using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using Microsoft.Win32;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

// The program's run sets the add-ins' globals the other classes' tests set too: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSTests
{
    /// <summary>The diagnosis add-ins (device state manager, state view) through the real program: its Main on a fresh registry, the administrator
    /// logged in, the stand-in DTMs in the project (modem MODEM-1 with PT-101 set to a failure and TT-201 on its loop), the add-ins'
    /// windows opened from the View menu, the scans through the kernel's diagnosis.</summary>
    public class DiagnosisJobTests
    {
        private const string REG = @"Software\PACTware\PACTware 4.0\";
        private static bool Fresh;
        private Form F; private IPACTwareKernel K; private IPACTwareProjectNode Modem, Pt, Tt;
        private readonly List<string> Dialogs = new List<string>();

        /// <summary>Mono saves a changed registry key on a timer 3 s later. A timer busy just as the runner unloads the test domain makes
        /// Mono's timer thread fail while it is aborted, and the runner's exit then waits on the unload for ever: the unload first waits
        /// out the saves the program's last runs started.</summary>
        static DiagnosisJobTests() => AppDomain.CurrentDomain.DomainUnload += (s, e) => System.Threading.Thread.Sleep(3500);

        private static IEnumerable<Control> All(Control c) => new[] { c }.Concat(c.Controls.Cast<Control>().SelectMany(All));
        private static Control Find(Control root, string name) => All(root).First(c => c.Name == name);
        private static void Click(Control root, string name) => ((Button)Find(root, name)).PerformClick();
        private static string Id(object o) => ((IPACTwareDescriptor)o).id;
        private static bool Until(Func<bool> cond, int seconds = 10)
        {
            for (var sw = Stopwatch.StartNew(); !cond() && sw.ElapsedMilliseconds < seconds * 1000; System.Threading.Thread.Sleep(10)) Application.DoEvents();
            return cond();
        }

        /// <summary>Runs Main; the script runs once the main window shows, then the program exits unsaved. A message box asking
        /// is answered "Yes"; any other one and any error window is noted and closed (and fails the test).</summary>
        private void Run(Action script)
        {
            if (!Fresh) Registry.LocalMachine.DeleteSubKeyTree(REG, false); // once a process: the device object keeps its diagnosis key open
            Fresh = true;
            StandInDtms.Installer.Register();
            Exception failure = null; bool ran = false; F = null;
            var tm = new Timer { Interval = 50 };
            tm.Tick += (s, e) =>
            {
                foreach (var w in Application.OpenForms.Cast<Form>().ToArray())
                {
                    var login = All(w).FirstOrDefault(c => c.GetType().Name == "ctrlUserLogin");
                    var yes = All(w).OfType<Button>().FirstOrDefault(b => b.Text == "Yes");
                    if (login != null) { PWUtil4.clsComboBox.SetComboItemData((ComboBox)Find(login, "cmbUser"), 4, -1); Click(login, "btOk"); }
                    else if (w.GetType().Name == "frmMain" && w.Visible && F == null)
                    {
                        F = w; K = ((IPACTwareUIKernel)w).PACTwareKernel();
                        F.BeginInvoke(new MethodInvoker(() =>
                        {
                            try { script(); ran = true; } catch (Exception ex) { failure = ex; }
                            ((IPACTwareDiagnosis)K).CancelDiagnosisUpdate(); // exit as a user does: the scan stopped, its devices disconnected
                            Settled();
                            ((IPACTwareAction)K).NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO);
                            F.Close();
                        }));
                    }
                    else if (!w.Visible || !(w.Modal && w.GetType().Name != "frmWindow" || All(w).Any(c => c.GetType().Name == "ctrlErrorMsg"))) continue;
                    else if (yes != null) yes.PerformClick();
                    else { Dialogs.Add(string.Join(" ", All(w).Select(c => c.Text))); w.Close(); }
                }
            };
            tm.Start();
            try { Assembly.Load("PWPO").EntryPoint.Invoke(null, null); }
            finally { tm.Dispose(); }
            if (failure != null) throw new Exception("The script failed", failure);
            Assert.True(ran);
            Assert.Empty(Dialogs);
        }

        private IPACTwareProjectNode Add(IPACTwareProjectNode parent, string name, string tag)
        {
            var cat = Enumerable.Range(1, K.Catalogue().Count).Select(i => K.Catalogue().Item(i)).First(c => c.Name.Contains(name));
            var col = K.Project().Collection; var before = Enumerable.Range(1, col.Count).Select(i => Id(col.Item(i))).ToList();
            Assert.True(K.Project().AddProjectNode(parent == null ? "" : Id(parent), "", Id(cat), PWUtil4.clsGuid.GetGuid()));
            var n = Enumerable.Range(1, col.Count).Select(i => col.Item(i)).Single(x => !before.Contains(Id(x)) && x.CatalogueObject == cat);
            Assert.True(((IPACTwareProjectNode3)n).SetTagname(tag));
            return n;
        }

        private void Setup()
        {
            var old = K.Catalogue(); // a catalogue without the stand-ins: scanned first
            if (old.Count < 3) Assert.True(((IPACTwareAction)K).ScanDeviceCatalogue() && Until(() => K.Catalogue() != old, 30));
            Modem = Add(null, "Modem", "MODEM-1");
            Pt = Add(Modem.Childs.Item(1), "Pressure", "PT-101");
            Tt = Add(Modem.Childs.Item(1), "Temperature", "TT-201");
            Simulate(0, "Failure");
        }

        /// <summary>Sets Simulation on a simulated device of the modem's loop (0: PT-101, 1: TT-201), as a download of the DTM's value does.</summary>
        private void Simulate(int address, string value) => ((StandInDtms.HartModemDtm)Modem.GetObjectPointer()).Devices[address].Values["Simulation"] = value;

        /// <summary>The add-in's window holding the control, opened from the View menu unless it is open.</summary>
        private Form View(string item, string control)
        {
            Form w = null;
            Func<bool> open = () => (w = F.MdiChildren.FirstOrDefault(c => All(c).Any(x => x.Name == control))) != null;
            if (open()) return w;
            var v = All(F).OfType<MenuStrip>().First().Items.OfType<ToolStripMenuItem>().First(m => m.Text == "&Ansicht");
            v.ShowDropDown();
            v.DropDownItems.OfType<ToolStripMenuItem>().First(m => m.Text.Replace("&", "").Contains(item)).PerformClick();
            v.HideDropDown();
            Assert.True(Until(open));
            return w;
        }

        /// <summary>Whether the scan has ended and disconnected the devices it connected (within 10 s).</summary>
        private bool Settled()
        {
            var col = K.Project().Collection;
            return Until(() => !((IPACTwareDiagnosis)K).IsActive && Enumerable.Range(1, col.Count).All(i => col.Item(i).OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION));
        }

        private static S State(IPACTwareProjectNode n) => ((IPACTwareProjectNodeDiagnosis)n).State;

        [Fact]
        public void DeviceStateManagerScansTheSelectedDevicesSumsUpTheWorstStateAndStopsTheCycle()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pwx");
            Run(() =>
            {
                Setup();
                var dsm = View("Device State Manager", "fgTree"); var diag = (IPACTwareDiagnosis)K; var start = DateTime.Now.AddSeconds(-1);
                Click(dsm, "bSelectAll");
                Click(dsm, "bReadDeviceState");
                Assert.True(Until(() => ((IPACTwareProjectNodeDiagnosis)Tt).TimeStamp > start) && Settled());
                Assert.Equal("NOT_SUPPORTED FAILURE DIAGNOSIS_ACTIVE", string.Join(" ", new[] { Modem, Pt, Tt }.Select(State)));
                Assert.All(new[] { Modem, Pt, Tt }, n => Assert.True(((IPACTwareProjectNodeDiagnosis)n).TimeStamp > start));
                Assert.Contains("'Failure'", Find(dsm, "labelSummary").Text);
                Click(dsm, "bCloseShowStateView"); Click(dsm, "bCloseShowStateView"); // the state view opens once, then comes to the front
                F.MdiChildren.Single(c => All(c).Any(x => x.Name == "tabControl1")).Close();
                int cycles = 0;
                OnDiagnosisUpdateCycleFinishedEventHandler count = (s, e) => cycles++;
                diag.OnDiagnosisUpdateCycleFinished += count;
                Click(dsm, "bReadDeviceStateCyclical");
                Assert.True(Until(() => cycles >= 2));
                Click(dsm, "bReadDeviceStateCyclical"); // Stop
                Assert.True(Settled());
                int stopped = cycles;
                Until(() => false, 2);
                diag.OnDiagnosisUpdateCycleFinished -= count;
                Assert.Equal(stopped, cycles);
                var fg = (C1FlexGrid)Find(dsm, "fgTree"); // the selection, without PT-101, is kept with the project
                Func<string> selection = () => string.Join(" ", Enumerable.Range(1, fg.Rows.Count - 1).Select(r => fg[r, 2] + ":" + fg.GetCellCheck(r, 1)));
                fg[Enumerable.Range(1, fg.Rows.Count - 1).First(r => "PT-101".Equals(fg[r, 2])), 1] = false; // as a click on its check box
                dsm.Close();
                var act = (IPACTwareAction)K;
                Assert.True(act.SaveProject(file) && act.NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO) && act.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO));
                fg = (C1FlexGrid)Find(View("Device State Manager", "fgTree"), "fgTree");
                Assert.Equal(":Unchecked MODEM-1:Checked PT-101:Unchecked TT-201:Checked", selection());
            });
            File.Delete(file);
        }

        [Fact]
        public void ReadingTwoDevicesWithTheModemOnlineClosesEveryProgressWindowAndLeavesTheModemOnline()
        {
            Run(() =>
            {
                Setup();
                var diag = (IPACTwareDiagnosis)K; var online = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE; var start = DateTime.Now.AddSeconds(-1);
                Assert.True(K.Project().ConnectNode(Id(Modem), false) && Until(() => Modem.OnlineState == online));
                Assert.True(diag.StartDiagnosisUpdate(new[] { Pt, Tt }, false, 0)); // each transmitter is disconnected in a progress window of its own
                Assert.True(Until(() => !diag.IsActive && new[] { Pt, Tt }.All(n => n.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
                    && !Application.OpenForms.Cast<Form>().Any(w => w.GetType().Name == "frmWindow" && w.Visible && w.Modal)));
                Assert.Equal("FAILURE DIAGNOSIS_ACTIVE", string.Join(" ", new[] { Pt, Tt }.Select(State)));
                Assert.True(((IPACTwareProjectNodeDiagnosis)Tt).TimeStamp > start);
                Assert.Equal(online, Modem.OnlineState);
                Assert.True(K.Project().DisconnectNode(Id(Modem)));
            });
        }

        [Fact]
        public void StateViewFiltersTheScannedStatesLoadsSavedOnesClearsAndReopensAtStart()
        {
            string csv = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");
            Run(() =>
            {
                Setup();
                var diag = (IPACTwareDiagnosis)K; var nodes = new[] { Modem, Pt, Tt };
                Assert.True(diag.StartDiagnosisUpdate(nodes, false, 0) && Settled());
                Simulate(1, "On");
                Assert.True(diag.StartDiagnosisUpdate(nodes, false, 0) && Settled());
                var view = View("Diagnosis state view", "tabControl1");
                var cur = Find(view, "mGridCurrentState");
                Func<Control, string> rows = g =>
                {
                    var fg = (C1FlexGrid)Find(g, "mGridDiagnosisState");
                    return string.Join(" ", Enumerable.Range(1, fg.Rows.Count - 1).Select(r => fg[r, "Device tag"] + ":" + fg[r, "Status"]));
                };
                Func<string> history = () => string.Join(" ", ((System.ComponentModel.IListSource)diag.PWDiagnosisData.HistoryStateDataView).GetList()
                    .Cast<System.Data.DataRowView>().Select(r => r["Device tag"] + ":" + r["Status"])); // the history grid's rows
                Action<string> filter = box => { if (box != null) ((CheckBox)Find(cur, box)).Checked = !((CheckBox)Find(cur, box)).Checked; Click(cur, "mButtonPerformFiltering"); };
                Assert.Equal("MODEM-1:255 PT-101:3 TT-201:0 TT-201:7", rows(cur));
                foreach (var box in new[] { "mCheckBoxActive", "mCheckBoxNotSupported" }) filter(box);
                Assert.Equal("PT-101:3 TT-201:7", rows(cur));
                Click(cur, "mButtonResetFilter");
                Find(cur, "mTextBoxEnterDeviceName").Text = "TT";
                filter(null);
                Assert.Equal("TT-201:0 TT-201:7", rows(cur));
                filter("mCheckBoxShowLastState");
                Assert.Equal("TT-201:7", rows(cur));
                Click(cur, "mButtonResetFilter");
                diag.PWDiagnosisData.ExportToCsv(csv, true); // what Save and Load do with the file the user picks
                diag.PWDiagnosisData.ImportFromCsv(csv);
                Assert.Equal(rows(cur), history());
                Click(view, "mButtonClear");
                Assert.Equal("", rows(cur) + history());
            });
            File.Delete(csv);
            Run(() => Assert.NotNull(F.MdiChildren.FirstOrDefault(c => All(c).Any(x => x.Name == "tabControl1")))); // open at the last exit
            using (var k = Registry.CurrentUser.OpenSubKey(REG + "Settings", true)) k?.DeleteValue("frmDiagnosisStateview", false);
        }
    }
}
