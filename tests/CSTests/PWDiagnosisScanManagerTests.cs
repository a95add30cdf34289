/*
 * Drives the diagnosis scan manager against scripted fakes of the kernel, the project, the UI
 * thread invoker and each node's scan component, then checks what the manager reports. The
 * constructor wires the fakes so that connecting a node marks it online and notifies every
 * registered project sink, and disconnecting records the node id. UI invokes run at once on the
 * caller's thread. Manager events fill shared lists and signal a wait handle, which each test
 * reads after waiting on Finished. The scan timeout parameter is set before any test starts a
 * scan.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using PWDiagnosisScanManager;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace CSTests
{
    public class PWDiagnosisScanManagerTests
    {
        /// <summary>Scan component that answers with a fixed state on another thread, or never (null).</summary>
        private class Answering : IPACTwareDiagnosisKernel, ICloneable
        {
            /// <summary>
            /// Clone copies Answer, so a cloned component answers like the original, and mNode is
            /// the node given to Initialize, which is sent back in the event.
            /// </summary>
            public S? Answer; private IPACTwareProjectNode mNode;
            public event OnDiagnosisUpdateEventHandler OnUpdateDeviceDiagnosisState;
            public bool Initialize(IPACTwareProjectNode node, IPACTwareKernel kernel) { mNode = node; return true; }
            public bool UpdateDeviceDiagnosis()
            {
                // The event is raised from a pool thread, so answers reach the manager off the
                // calling thread. With Answer null nothing is raised, and only the scan timeout
                // ends the wait for this node.
                if (Answer != null) ThreadPool.QueueUserWorkItem(_ => OnUpdateDeviceDiagnosisState?.Invoke(this,
                    new PWUtil4.OnDiagnosisUpdateEventArgs((IPACTwareProjectNodeDiagnosis)mNode, true, Answer.Value, DateTime.Now)));
                return true;
            }
            public bool Cancel() => true;
            public bool Unload() => true;
            public object Clone() => new Answering { Answer = Answer };
        }

        /// <summary>
        /// Updates holds entries as "id=State" in arrival order. Updates and CycleEnds are locked
        /// by their handlers because those can run on pool threads.
        /// </summary>
        private readonly List<string> Log = new List<string>(), Disconnected = new List<string>(), Updates = new List<string>();
        /// <summary>
        /// Lets tests count how many project event sinks the manager leaves registered after a
        /// scan.
        /// </summary>
        private readonly Dictionary<string, IPACTwareProjectEvents3> Sinks = new Dictionary<string, IPACTwareProjectEvents3>();
        /// <summary>
        /// Maps each node id to its fake, so ConnectNode can change OnlineState and tests can read
        /// OnlineState and PrivateDialogsEnabled after a scan.
        /// </summary>
        private readonly Dictionary<string, ScanFake> Nodes = new Dictionary<string, ScanFake>();
        private readonly List<DateTime> CycleEnds = new List<DateTime>();
        private readonly ManualResetEvent Finished = new ManualResetEvent(false);
        /// <summary>
        /// FinishedSuccess stays null until the finished event fires, and Cancelled is set only by
        /// the cancelled event.
        /// </summary>
        private bool? FinishedSuccess; private bool Cancelled;
        private readonly IPACTwareDiagnosis Manager;

        public PWDiagnosisScanManagerTests()
        {
            var kernel = ScanFake.Kernel(Log); var project = new ScanFake(typeof(IPACTwareProject), typeof(IPACTwareProject3));
            var ui = new ScanFake(typeof(IPACTwareGUIThreadInvoker), typeof(IPACTwareUIKernel));
            kernel.Calls["UserInterface"] = a => new ScanFake(typeof(IPACTwareUIKernel), typeof(IPACTwareProgramParameter)).Obj;
            kernel.Calls["Project"] = a => project.Obj;
            // IsActive is routed back to the manager itself, so the kernel reports the same
            // activity the tests assert.
            kernel.Calls["get_IsActive"] = a => Manager.IsActive;
            // The project keys its sinks by descriptor id, like the kernel's project does.
            project.Calls["AddEventSink3"] = a => { var id = ((IPACTwareDescriptor)a[0]).id; if (Sinks.ContainsKey(id)) return false; Sinks[id] = (IPACTwareProjectEvents3)a[0]; return true; };
            project.Calls["RemoveEventSink3"] = a => Sinks.Remove(((IPACTwareDescriptor)a[0]).id);
            // The node is set online before any sink hears of it, so a sink reading OnlineState in
            // OnConnectNode sees it connected. Sinks are walked over a copy, so a sink may be
            // added or removed during the notification without breaking the loop.
            project.Calls["ConnectNode"] = a => { Nodes[(string)a[0]].Props["OnlineState"] = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE;
                foreach (var s in Sinks.Values.ToList()) s.OnConnectNode((string)a[0], true); return true; };
            // Every disconnect is recorded, which lets tests check that only the nodes the scan
            // itself connected get disconnected.
            project.Calls["DisconnectNode"] = a => { Disconnected.Add((string)a[0]); foreach (var s in Sinks.Values.ToList()) s.OnDisconnectNode((string)a[0], true); return true; };
            // The delegate runs synchronously on the calling thread, so UI work happens inline
            // instead of being queued.
            ui.Calls["BeginInvoke"] = a => { ((Delegate)a[0]).DynamicInvoke((object[])a[1]); return null; };
            Manager = new ScanManager(kernel.As<IPACTwareKernel>(), ui.As<IPACTwareGUIThreadInvoker>(), new PWUtil4.clsLanguage(new PWUtil4.clsPACTware(), "PWBOLNG", "", "GER", "Deutsch", 0x407));
            Manager.OnDiagnosisUpdate += (s, e) => { lock (Updates) Updates.Add(((IPACTwareDescriptor)e.Node).id + "=" + e.State); };
            Manager.OnDiagnosisUpdateCycleFinished += (s, e) => { lock (CycleEnds) CycleEnds.Add(DateTime.Now); };
            Manager.OnDiagnosisUpdateCancelled += (s, e) => Cancelled = true;
            // FinishedSuccess is stored before the handle is set, so a test woken by Finished
            // reads the result. The parameter call below sets the scan timeout to 300, which the
            // last test measures as milliseconds.
            Manager.OnDiagnosisUpdateFinished += (s, e) => { FinishedSuccess = e.Success; Finished.Set(); };
            ((IPACTwareProgramParameterEvents)Manager).OnSetParameter(
                "<PACTware xmlns=\"x-schema:P\"><Parameters><DiagnosisScanTimeout diagnosisScanTimeout=\"300\"/></Parameters></PACTware>");
        }

        /// <summary>
        /// Builds a node fake and registers it in Nodes under id. An answer of null yields a scan
        /// component that never responds. Dialogs start enabled so tests can check they end enabled
        /// again.
        /// </summary>
        private IPACTwareProjectNode Node(string id, S? answer, PACTwareEnumNodeOnlineState online = PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE)
        {
            var n = Nodes[id] = new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareProjectNode3), typeof(IPACTwareProjectNodeDiagnosis),
                                             typeof(IPACTwareProjectNodeDiagnosis2), typeof(IPACTwareDescriptor));
            n.Calls["get_id"] = a => id;
            n.Calls["get_Parents"] = a => ScanFake.Nodes();
            // Each call yields a fresh scan component carrying the same answer.
            n.Calls["GetDiagnosisKernel"] = a => new Answering { Answer = answer };
            n.Props["OnlineState"] = online; n.Props["PrivateDialogsEnabled"] = true;
            return n.As<IPACTwareProjectNode>();
        }

        /// <summary>
        /// A starts offline and answers FAILURE, B never answers, and C answers at once. The
        /// expected results are in node order, and B is reported as DIAGNOSIS_PASSIVE after its
        /// timeout. The success flag is false because of B, and only A is disconnected because only
        /// A was connected for the scan.
        /// </summary>
        [Fact]
        public void SingleScanReadsEachNodeAndTimesOutSilentOne()
        {
            var nodes = ScanFake.Nodes(Node("A", S.FAILURE, PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION), Node("B", null), Node("C", S.DIAGNOSIS_ACTIVE));
            Assert.True(Manager.StartDiagnosisUpdate(nodes, false, 0));
            Assert.True(Manager.IsActive);
            // A second start while the first scan is running is refused.
            Assert.False(Manager.StartDiagnosisUpdate(nodes, false, 0));
            Assert.True(Finished.WaitOne(5000));
            Assert.Equal(new[] { "A=FAILURE", "B=DIAGNOSIS_PASSIVE", "C=DIAGNOSIS_ACTIVE" }, Updates);
            Assert.False(FinishedSuccess);
            Assert.False(Manager.IsActive);
            Assert.Equal(new[] { "A" }, Disconnected);                  // connected for the scan, disconnected after it
            Assert.True((bool)Nodes["A"].Props["PrivateDialogsEnabled"]);
            Assert.Single(Sinks);                                         // still hears project events
            Assert.False(Cancelled);
        }

        [Fact]
        public void CyclicScanKeepsMinimumCycleTimeUntilCancelled()
        {
            // Waits up to 100 × 20 ms = 2 s for three cycle ends before cancelling.
            Assert.True(Manager.StartDiagnosisUpdate(new[] { Node("A", S.CHECK_FUNCTION), Node("B", S.MAINTENANCE_REQUIRED) }, true, 200));
            for (int i = 0; i < 100 && CycleEnds.Count < 3; i++) Thread.Sleep(20);
            Assert.True(Manager.CancelDiagnosisUpdate());
            Assert.True(Finished.WaitOne(5000));
            Assert.True(CycleEnds.Count >= 3);
            // Allows 20 ms of slack under the requested 200 ms minimum cycle time. The first four
            // updates may hold only A's and B's states, with A's first.
            Assert.True(CycleEnds[2] - CycleEnds[1] >= TimeSpan.FromMilliseconds(180));
            Assert.Equal(new[] { "A=CHECK_FUNCTION", "B=MAINTENANCE_REQUIRED" }, Updates.Take(4).Distinct());
            Assert.True(Cancelled);
            Assert.False(Manager.IsActive);
        }

        [Fact]
        public void ErrorWhileReportingAStateEnablesTheDialogsAgainAndDisconnects()
        {
            // This listener throws on every update. The loop below allows up to 2 s for the
            // disconnect, so it may arrive after Finished is set.
            Manager.OnDiagnosisUpdate += (s, e) => throw new InvalidOperationException("listener");
            Assert.True(Manager.StartDiagnosisUpdate(ScanFake.Nodes(Node("A", S.FAILURE, PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)), false, 0));
            Assert.True(Finished.WaitOne(5000));
            for (int i = 0; i < 100 && Disconnected.Count == 0; i++) Thread.Sleep(20);
            Assert.False(FinishedSuccess);
            Assert.Equal(new[] { "A" }, Disconnected);
            Assert.True((bool)Nodes["A"].Props["PrivateDialogsEnabled"]);
            Assert.False(Manager.IsActive);
        }

        [Fact]
        public void CyclicStartThatFindsNoScanComponentEnablesTheDialogsAgainAndDisconnects()
        {
            var node = Node("A", null, PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION);
            // The scan component is replaced with null after Node built the fake. The cyclic start
            // then fails synchronously, so disconnection and the dialog flag are checked without
            // waiting.
            Nodes["A"].Calls["GetDiagnosisKernel"] = a => null;
            Assert.False(Manager.StartDiagnosisUpdate(ScanFake.Nodes(node), true, 200));
            Assert.Equal(new[] { "A" }, Disconnected);
            Assert.True((bool)Nodes["A"].Props["PrivateDialogsEnabled"]);
            Assert.False(Manager.IsActive);
        }

        [Fact]
        public void TimeoutOfACancelledScanDoesNotCutTheNextScanShort()
        {
            // A never answers and is cancelled, and B starts about 150 ms later. A's 300 ms
            // timeout would fire about 150 ms into B's scan. A finish before 250 ms would
            // therefore mean A's timer ended B's scan, and the 250 ms bound leaves slack under B's
            // own 300 ms.
            Assert.True(Manager.StartDiagnosisUpdate(ScanFake.Nodes(Node("A", null)), false, 0));
            Assert.True(Manager.CancelDiagnosisUpdate());
            Thread.Sleep(150);
            // Reset so the wait below can only be satisfied by B's finish, not by a signal left
            // over from A.
            Finished.Reset();
            var secondStart = DateTime.Now;
            Assert.True(Manager.StartDiagnosisUpdate(ScanFake.Nodes(Node("B", null)), false, 0));
            Assert.True(Finished.WaitOne(5000));
            Assert.True(DateTime.Now - secondStart >= TimeSpan.FromMilliseconds(250));   // B's own 300 ms timeout, not A's
        }
    }
}
