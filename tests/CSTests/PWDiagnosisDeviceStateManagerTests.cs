/*
 * Tests the device state manager against a fake project tree. The constructor builds six ScanFake
 * nodes with protocol collections and persistent data kept in a dictionary. It also records each
 * handler the manager subscribes to the kernel's diagnosis events. Each test builds a Manager (or,
 * for the window, the add-in and main form) over these fakes. The tests check which nodes the tree
 * keeps, protocol selection, saving and reloading the selection, state priority, the grid and
 * summary, and delivery of kernel events.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using PWDiagnosisDeviceStateManager.BusinessObjects;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace CSTests
{
    public class PWDiagnosisDeviceStateManagerTests
    {
        // Project: COMM (top, diagnosis) > channel CH > HART1, PB1, HART2 (diagnosis) and X (no diagnosis); Y (top, no diagnosis).
        private readonly Dictionary<string, ScanFake> N = new Dictionary<string, ScanFake>();
        /// <summary>
        /// Holds persistent data by node id. It is shared by every manager in one test, so a second
        /// manager reads what the first one saved.
        /// </summary>
        private readonly Dictionary<string, string> Stored = new Dictionary<string, string>();
        private readonly ScanFake Kernel = new ScanFake(typeof(IPACTwareKernel), typeof(IPACTwareAction), typeof(IPACTwareErrorHandler), typeof(IPACTwareLog3), typeof(IPACTwareLog),
            typeof(IPACTwareDiagnosis), typeof(IPACTwareDiagnosis2)), Project = new ScanFake(typeof(IPACTwareProject));
        /// <summary>
        /// Receives every delegate passed to add_OnDiagnosisUpdate or
        /// add_BeforeStartDiagnosisUpdate; tests pick them out by delegate type and call them.
        /// </summary>
        private readonly List<Delegate> Handlers = new List<Delegate>();

        /// <summary>
        /// Builds a protocol collection whose Item is one-based, so Item(1) gives ids[0]. Each
        /// protocol's Id and Name are the same string.
        /// </summary>
        private static IPACTwareProtocolCollection Prots(params string[] ids)
        {
            var c = new ScanFake(typeof(IPACTwareProtocolCollection)); c.Calls["get_Count"] = a => ids.Length;
            // Each Item call builds a new protocol fake, so two reads of one index give equal Ids
            // but different objects.
            c.Calls["Item"] = a => { var p = new ScanFake(typeof(IPACTwareProtocol)); p.Props["Id"] = p.Props["Name"] = ids[Convert.ToInt32(a[0]) - 1]; return p.Obj; };
            return c.As<IPACTwareProtocolCollection>();
        }

        /// <summary>
        /// Registers the node in N under its id and returns its proxy. A parent must already be in
        /// N, or the lookup throws.
        /// </summary>
        private object Add(string id, PACTwareEnumProjectNodeTyp typ, bool diag, string parent, IPACTwareProtocolCollection req, IPACTwareProtocolCollection sup)
        {
            // Only nodes built with diag get IPACTwareProjectNodeDiagnosis. The tree test expects
            // X and Y, which lack it, to be left out.
            var n = N[id] = diag ? new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareDescriptor), typeof(IPACTwareProjectNodeDiagnosis))
                                 : new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareDescriptor));
            var cat = new ScanFake(typeof(IPACTwareCatalogueNode)); cat.Props["RequiredProtocols"] = req; cat.Props["SupportedProtocols"] = sup;
            n.Props["id"] = n.Props["Tagname"] = id; n.Props["Typ"] = typ; n.Props["CatalogueObject"] = cat.Obj;
            n.Props["Parents"] = parent == null ? ScanFake.Nodes() : ScanFake.Nodes(N[parent].Obj);
            // Childs starts empty; the constructor replaces it for COMM and CH once their children
            // exist.
            n.Props["Childs"] = ScanFake.Nodes(); n.Props["Icon"] = System.Drawing.SystemIcons.Information; n.Props["StateText"] = "state of " + id;
            // Returns an empty string when nothing has been saved for this id.
            n.Calls["GetPersistentData"] = a => Stored.TryGetValue(id, out var s) ? s : "";
            // Only the second argument is stored; the first is ignored.
            n.Calls["SetPersistentData"] = a => { Stored[id] = (string)a[1]; return true; };
            return n.Obj;
        }

        public PWDiagnosisDeviceStateManagerTests()
        {
            var dev = PACTwareEnumProjectNodeTyp.ID_DEVICE;
            Add("COMM", dev, true, null, Prots(), Prots("HART", "PB"));
            Add("CH", PACTwareEnumProjectNodeTyp.ID_CHANNEL, false, "COMM", Prots(), Prots());
            // Set only after CH exists, because Add links a child to its parent but never a parent
            // to its child.
            N["COMM"].Props["Childs"] = ScanFake.Nodes(N["CH"].Obj);
            // X requires HART but has no diagnosis. HART2 requires FF as well as HART.
            N["CH"].Props["Childs"] = ScanFake.Nodes(Add("HART1", dev, true, "CH", Prots("HART"), Prots()), Add("PB1", dev, true, "CH", Prots("PB"), Prots()),
                                                     Add("X", dev, false, "CH", Prots("HART"), Prots()), Add("HART2", dev, true, "CH", Prots("HART", "FF"), Prots()));
            Add("Y", dev, false, null, Prots("HART"), Prots());
            // The project collection lists all six nodes, top and nested alike.
            Project.Props["Collection"] = ScanFake.Nodes(N.Values.Select(n => n.Obj).ToArray());
            Kernel.Calls["Project"] = a => Project.Obj;
            Project.Calls["GetProjectNode"] = a => N.TryGetValue((string)a[0], out var n) ? n.Obj : null;
            Kernel.Calls["add_OnDiagnosisUpdate"] = Kernel.Calls["add_BeforeStartDiagnosisUpdate"] = a => { Handlers.Add((Delegate)a[0]); return null; };
        }

        /// <summary>
        /// Each call builds a new manager over the same fakes and the same Stored dictionary.
        /// </summary>
        private Manager NewManager() => new Manager(Kernel.As<IPACTwareKernel>(), Project.As<IPACTwareProject>(), null);
        /// <summary>
        /// The nodes are expected to be Traversable; the cast throws on anything else.
        /// </summary>
        private static string[] Names(IEnumerable nodes) => nodes.Cast<Traversable>().Select(t => t.Name).ToArray();

        [Fact]
        public void TreeHoldsTopDevicesWithDiagnosisAndWalksThroughChannels()
        {
            var m = NewManager();
            Assert.Equal(Traversable.HOST_PC_NAME, m.RootNode.Name);
            // Y is a top device without diagnosis, so it is absent.
            Assert.Equal(new[] { "COMM" }, Names(m.RootNode.Childs));
            // The channel CH has no diagnosis, but it is kept as the step between COMM and its
            // devices.
            Assert.Equal(new[] { "CH" }, Names(m.RootNode.Childs[0].Childs));
            Assert.Equal(new[] { "HART1", "PB1", "HART2" }, Names(m.RootNode.Childs[0].Childs[0].Childs));
            // GetNode finds a node three levels below the root by its id.
            Assert.Equal("PB1", m.GetNode("PB1").ID);
        }

        [Fact]
        public void ProtocolSelectionPicksDevicesWhoseUsedProtocolMatches()
        {
            var m = NewManager();
            // HART is named by several nodes, but each protocol appears only once, in this order.
            Assert.Equal(new[] { "HART", "PB" }, m.CollectedProtocols.Cast<IPACTwareProtocol>().Select(p => p.Id));
            m.GetNode("PB1").Selected = true;
            m.GetNode("CH").Selected = true;                      // a channel is never selected
            // Selecting by HART from the root drops PB1's earlier selection. It picks HART2 even
            // though HART2 also requires FF, and X is not in the tree to be picked.
            m.SelectByProtocol(new ArrayList { m.CollectedProtocols[0] }, m.RootNode);
            Assert.Equal(new[] { "HART1", "HART2" }, Names(m.CurrentlySelectedDeviceNodes));
            Assert.False(m.GetNode("CH").Selected);
        }

        [Fact]
        public void SelectionIsKeptWithTheProject()
        {
            var m = NewManager();
            m.GetNode("PB1").Selected = true;
            Assert.True(m.SavePersistentData());
            // PB1's selection is saved in the persistent data of COMM, the top device above it.
            Assert.Contains("<Node id=\"PB1\"/>", Stored["COMM"]);
            var restored = NewManager();
            // The new manager gets PB1's selection only by reading Stored back through
            // GetPersistentData.
            restored.LoadPersistentData();
            Assert.Equal(new[] { "PB1" }, Names(restored.CurrentlySelectedDeviceNodes));
        }

        [Fact]
        public void WorstStateRanksHighest()
        {
            var worstLast = new[] { S.NOT_SUPPORTED, S.DIAGNOSIS_PASSIVE, S.DIAGNOSIS_ACTIVE, S.MAINTENANCE_REQUIRED, S.OUT_OF_SPECIFICATION, S.CHECK_FUNCTION, S.FAILURE };
            // The stable second sort falls back to enum order when two states have equal priority,
            // so this exact order holds only if the priorities rank them strictly.
            Assert.Equal(worstLast, worstLast.OrderBy(s => (int)s).OrderBy(Manager.GetDiagnosisStatePriority).ToArray());
            // The state is set before the manager is built, because the node reads it when it is
            // created.
            N["HART1"].Props["State"] = S.FAILURE;
            Assert.Equal(PWCommon.DiagnosisStatePriority.Failure, NewManager().GetNode("HART1").DiagnosisStatePriority);
        }

        [Fact]
        public void WindowShowsDevicesAndSummaryOfTheWorstState()
        {
            // PB1's FAILURE ranks highest among these states, so the summary must show PB1's
            // StateText.
            N["COMM"].Props["State"] = S.DIAGNOSIS_ACTIVE; N["HART1"].Props["State"] = S.CHECK_FUNCTION;
            N["PB1"].Props["State"] = S.FAILURE; N["HART2"].Props["State"] = S.MAINTENANCE_REQUIRED;
            var ui = new ScanFake(typeof(IPACTwareUIKernel), typeof(IPACTwareWindowCollection), typeof(IPACTwareAddinCollection));
            ui.Calls["PACTwareKernel"] = a => Kernel.Obj; ui.Props["Language"] = 1033;
            var wnd = new ScanFake(typeof(IPACTwareWindow), typeof(IPACTwareControlEvents), typeof(IPACTwareDescriptor)); wnd.Props["id"] = "W1";
            var addin = new PWDiagnosisDeviceStateManager.AddinBase();
            // The add-in is initialised first, because the form is given the add-in at
            // initialisation.
            Assert.True(addin.Initialise(ui.As<IPACTwareUIKernel>()));
            var form = new PWDiagnosisDeviceStateManager.GUI.MainForm();
            Assert.True(form.IPACTwareControl_Initialise(wnd.As<IPACTwareControlEvents>(), addin, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, ""));
            var grid = (C1.Win.C1FlexGrid.C1FlexGrid)form.Controls.Find("fgTree", true)[0];
            // Grid rows from index 2 on list the devices in tree order. The channel CH, though it
            // is in the manager's tree, has no row.
            Assert.Equal(new[] { "COMM", "HART1", "PB1", "HART2" }, Enumerable.Range(2, grid.Rows.Count - 2).Select(r => grid[r, "NAME"]).ToArray());
            Assert.Contains("state of PB1", form.Controls.Find("labelSummary", true)[0].Text);
        }

        [Fact]
        public void KernelUpdatesReachTheirTreeNode()
        {
            var m = NewManager(); var seen = new List<string>();
            m.DoRefreshEvent = (n, byUpdate) => seen.Add(n.Name + "=" + byUpdate);
            m.BeforeStartDiagnosisUpdateEvent += (s, n) => seen.Add("before " + n.Name);
            // Single also proves the one manager subscribed each event exactly once.
            Handlers.OfType<BeforeStartDiagnosisUpdateEventHandler>().Single()(Kernel.Obj, (IPACTwareProjectNode)N["PB1"].Obj);
            Handlers.OfType<OnDiagnosisUpdateEventHandler>().Single()(Kernel.Obj,
                new PWUtil4.OnDiagnosisUpdateEventArgs((IPACTwareProjectNodeDiagnosis)N["HART2"].Obj, true, S.FAILURE, DateTime.Now));
            // The before-event goes to BeforeStartDiagnosisUpdateEvent and does not refresh. The
            // update for HART2 refreshes its tree node with byUpdate true.
            Assert.Equal(new[] { "before PB1", "HART2=True" }, seen);
        }
    }
}
