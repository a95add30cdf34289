/*
 * Tests the diagnosis data store by creating it from its assembly and feeding it through a fake
 * kernel's OnDiagnosisUpdate event. DiagnosisFake builds the kernel and GUI invoker fakes and
 * keeps the handler the store subscribes during Initialize. Report builds a fake diagnosis node
 * and raises that handler directly. Tests read the results through the store's views as
 * DataRowView lists and check that nothing reached the kernel's error handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace CSTests
{
    /// <summary>Kernel with the diagnosis data store loaded the kernel's way (type by name from its assembly); Report raises OnDiagnosisUpdate.</summary>
    public class DiagnosisFake
    {
        /// <summary>
        /// Collects the message of each two-argument Add call on the kernel; the tests expect it to
        /// stay empty, except for one entry after the malformed filter.
        /// </summary>
        public readonly List<string> Errors = new List<string>();
        public readonly ScanFake Kernel = new ScanFake(typeof(IPACTwareKernel), typeof(IPACTwareKernel3), typeof(IPACTwareErrorHandler), typeof(IPACTwareLog), typeof(IPACTwareDiagnosis));
        public readonly IPACTwareDiagnosisData Data;
        /// <summary>
        /// Holds the handler the store subscribes through add_OnDiagnosisUpdate; it stays null
        /// until Initialize has run, and Report calls it without a null check.
        /// </summary>
        private OnDiagnosisUpdateEventHandler mUpdate;

        public DiagnosisFake()
        {
            var invoker = new ScanFake(typeof(IPACTwareGUIThreadInvoker));
            // Runs the delegate at once with its argument array, so a row is in the view as soon
            // as Report returns, with no GUI thread involved.
            invoker.Calls["BeginInvoke"] = a => { ((Delegate)a[0]).DynamicInvoke((object[])a[1]); return null; };
            Kernel.Calls["add_OnDiagnosisUpdate"] = a => mUpdate += (OnDiagnosisUpdateEventHandler)a[0];
            // Only the two-argument overload is recorded, and its second argument is taken as the
            // message text.
            Kernel.Calls["Add"] = a => { if (a.Length == 2) Errors.Add((string)a[1]); return null; };
            // The store is reached only through its interfaces, since it is created by type name
            // from the PWDiagnosisData assembly.
            Data = (IPACTwareDiagnosisData)System.Reflection.Assembly.Load("PWDiagnosisData").CreateInstance("PWDiagnosisData.PWDiagnosisData");
            Kernel.Props["PWDiagnosisData"] = Data;
            // Initialize must succeed and must subscribe mUpdate, because every Report call
            // invokes it.
            Assert.True(Data.Initialize(Kernel.As<IPACTwareKernel>(), invoker.As<IPACTwareGUIThreadInvoker>()));
        }

        public void Report(string id, string tag, S state, int minute)
        {
            var n = new ScanFake(typeof(IPACTwareProjectNode), typeof(IPACTwareProjectNode3), typeof(IPACTwareProjectNodeDiagnosis), typeof(IPACTwareDescriptor));
            n.Props["id"] = id; n.Props["Tagname"] = tag; n.Props["Address"] = "A" + id; n.Props["DeviceName"] = "DTM " + id;
            n.Props["CatalogueObject"] = new ScanFake(typeof(IPACTwareCatalogueNode)).Obj;
            // The timestamp carries 500 ms, but the tests expect whole seconds back, so the row
            // value drops the milliseconds.
            n.Props["State"] = state; n.Props["TimeStamp"] = new DateTime(2024, 5, 6, 7, minute, 0, 500);
            // The args carry DateTime.Now, yet the rows hold the node's TimeStamp, so the store
            // reads the time from the node.
            mUpdate(Kernel.Obj, new PWUtil4.OnDiagnosisUpdateEventArgs((IPACTwareProjectNodeDiagnosis)n.Obj, true, state, DateTime.Now));
        }

        /// <summary>
        /// Enumerates the view's list in its current sort and filter order.
        /// </summary>
        public static List<DataRowView> Rows(object view) => ((IListSource)view).GetList().Cast<DataRowView>().ToList();
        public List<int> Serials(object view) => Rows(view).Select(r => (int)r["Serial No"]).ToList();
    }

    public class PWDiagnosisDataTests
    {
        private const string Current = "CurrentDiagnosisStateTable";
        /// <summary>
        /// xUnit makes a new class instance for each test, so each test gets its own store.
        /// </summary>
        private readonly DiagnosisFake F = new DiagnosisFake();

        [Fact]
        public void StateChangesAreKeptAsRows()
        {
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 1);
            // Repeating the unchanged ACTIVE state at minute 2 adds no row. The FAILURE at minute
            // 3 becomes serial 2, and node 2 becomes serial 3.
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 2);
            F.Report("1", "T1", S.FAILURE, 3);
            F.Report("2", "T2", S.DIAGNOSIS_ACTIVE, 4);
            var rows = DiagnosisFake.Rows(F.Data.CurrentStateDataView);
            Assert.Equal(new[] { "1:T1:0", "2:T1:3", "3:T2:0" }, rows.Select(r => r["Serial No"] + ":" + r["Device tag"] + ":" + r["Status"]));
            Assert.Equal(new DateTime(2024, 5, 6, 7, 3, 0), rows[1]["Timestamp status"]);
            Assert.Equal(new object[] { "A1", "DTM 1", "1" }, new[] { rows[1]["Address"], rows[1]["Device type (DTM)"], rows[1]["ProjectNodeId"] });
            var data2 = (IPACTwareDiagnosisData2)F.Data;
            // The oldest is minute 1, not the skipped repeat at minute 2, and the newest is node
            // 2's minute 4.
            Assert.Equal(new DateTime(2024, 5, 6, 7, 1, 0), data2.OldestTimeStampFromCurrentStateDataSet);
            Assert.Equal(new DateTime(2024, 5, 6, 7, 4, 0), data2.NewestTimeStampFromCurrentStateDataSet);
            // Clearing also resets the serial counter, since the next report gets serial 1 again.
            F.Data.Clear(Current);
            Assert.Empty(DiagnosisFake.Rows(F.Data.CurrentStateDataView));
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 5);
            Assert.Equal(new[] { 1 }, F.Serials(F.Data.CurrentStateDataView));
            Assert.Empty(F.Errors);
        }

        [Fact]
        public void OnlyLastStateFilterFollowsNewRows()
        {
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 1);
            F.Report("1", "T1", S.FAILURE, 2);
            F.Report("2", "T2", S.DIAGNOSIS_ACTIVE, 3);
            // An empty expression with only-last set keeps each node's newest row: serial 2 for
            // node 1 and serial 3 for node 2.
            Assert.True(F.Data.SetRowFilter(Current, "", true));
            Assert.Equal(new[] { 2, 3 }, F.Serials(F.Data.CurrentStateDataView));
            // The status filter applies after the only-last choice, so node 1's older ACTIVE row
            // (serial 1) stays hidden behind its FAILURE row.
            Assert.True(F.Data.SetRowFilter(Current, "([Status] = 0)", true));
            Assert.Equal(new[] { 3 }, F.Serials(F.Data.CurrentStateDataView));
            // Node 1's new ACTIVE row replaces its FAILURE row as its last state, and the view
            // picks it up without setting the filter again.
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 4);
            Assert.Equal(new[] { 3, 4 }, F.Serials(F.Data.CurrentStateDataView));
            Assert.True(F.Data.SetRowFilter(Current, "([Status] = 0)", false));
            Assert.Equal(new[] { 1, 3, 4 }, F.Serials(F.Data.CurrentStateDataView));
            // A malformed expression returns false and reports exactly one error to the kernel.
            Assert.False(F.Data.SetRowFilter(Current, "[Status] = = 0", false));
            Assert.Single(F.Errors);
        }

        [Fact]
        public void CsvExportImportsIntoHistory()
        {
            // The comma and the quotes in the tag test CSV quoting; the round trip must give the
            // tag back unchanged.
            F.Report("1", "Tank, \"north\"", S.OUT_OF_SPECIFICATION, 1);
            F.Report("2", "T2", S.NOT_SUPPORTED, 9);
            string file = Path.GetTempFileName();
            try
            {
                F.Data.ExportToCsv(file, true);
                Assert.StartsWith("Serial No,Timestamp status,Device tag,Address,Status,Device type (DTM),ProjectNodeId", File.ReadAllText(file));
                // The import fills the history table; the current table keeps its rows.
                F.Data.ImportFromCsv(file);
            }
            finally { File.Delete(file); }
            var cur = DiagnosisFake.Rows(F.Data.CurrentStateDataView); var hist = DiagnosisFake.Rows(F.Data.HistoryStateDataView);
            Assert.Equal(2, hist.Count);
            // Row by row, every column of history must equal current, serials and timestamps
            // included.
            foreach (var c in new[] { "Serial No", "Timestamp status", "Device tag", "Address", "Status", "Device type (DTM)", "ProjectNodeId" })
                Assert.Equal(cur.Select(r => r[c]), hist.Select(r => r[c]));
            var data2 = (IPACTwareDiagnosisData2)F.Data;
            Assert.Equal(new DateTime(2024, 5, 6, 7, 9, 0), data2.NewestTimeStampFromHistoryStateDataSet);
            Assert.Equal(new DateTime(2024, 5, 6, 7, 1, 0), data2.OldestTimeStampFromHistoryStateDataSet);
            Assert.Empty(F.Errors);
        }
    }
}
