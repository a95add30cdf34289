/*
 * Loads the state view add-in by reflection the way the frame does, opens its view from the ProgId
 * the add-in returns, and checks the rows of the current-state grid. The constructor feeds four
 * reports for three nodes into a diagnosis fake and scripts a UI kernel whose ShowWindow records
 * its third argument. Filter settings applied to the grid decide which rows remain. The last test
 * checks that a filter outlives its view, and that a view left open at unload is shown again by
 * the next add-in instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using PWDiagnosisStateView.GUI;
using PWID;
using Xunit;
using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace CSTests
{
    /// <summary>The state view add-in as the frame loads it: add-in by class name, Initialise, the view by its ProgId.</summary>
    public class PWDiagnosisStateViewTests
    {
        /// <summary>
        /// The load parameter is passed to both the ProgId lookup and the view's Initialise.
        /// ShowWindow must receive it again when the view is reopened at start.
        /// </summary>
        private const string Load = "###DiagnosisSTATEVIEWLOAD###";
        private readonly DiagnosisFake F = new DiagnosisFake();
        private readonly ScanFake Uik = new ScanFake(typeof(IPACTwareUIKernel), typeof(IPACTwareWindowCollection));
        private readonly ScanFake Window = new ScanFake(typeof(IPACTwareControlEvents), typeof(IPACTwareWindow), typeof(IPACTwareDescriptor));
        private readonly List<string> Shown = new List<string>();

        public PWDiagnosisStateViewTests()
        {
            Uik.Calls["PACTwareKernel"] = a => F.Kernel.Obj;
            Uik.Calls["Item"] = a => Window.Obj;
            Uik.Calls["ShowWindow"] = a => { Shown.Add((string)a[2]); return "W1"; };
            Window.Props["id"] = "W1";
            // Node 1 reports twice and so has two history rows. Tag T%2 contains a percent sign to
            // test name filtering.
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 1);
            F.Report("1", "T1", S.FAILURE, 2);
            F.Report("2", "T%2", S.NOT_SUPPORTED, 3);
            F.Report("3", "X3", S.CHECK_FUNCTION, 4);
        }

        private IPACTwareAddinKernel Addin()
        {
            // Each call creates a new add-in instance, so one program run can be simulated after
            // another.
            var addin = (IPACTwareAddinKernel)System.Reflection.Assembly.Load("PWDiagnosisStateView").CreateInstance("PWDiagnosisStateView.AddinBase");
            Assert.True(addin.Initialise(Uik.As<IPACTwareUIKernel>()));
            return addin;
        }

        private ctrlDiagnosisGrid Open(IPACTwareAddinKernel addin, out IPACTwareControl view)
        {
            string progId = ((IPACTwareControlInformation)addin).GetUserInterfaceProgId(PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Load);
            view = (IPACTwareControl)addin.GetType().Assembly.CreateInstance(progId);
            Assert.True(view.Initialise(Window.As<IPACTwareControlEvents>(), (IPACTwareDescriptor)addin, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, Load));
            // Find searches nested controls, and Single fails unless exactly one control has that
            // name.
            return (ctrlDiagnosisGrid)((Control)view).Controls.Find("mGridCurrentState", true).Single();
        }

        /// <summary>
        /// Row 0 is the header, so rows 1 to Count−1 are read as "tag=status". The status is the
        /// state's numeric value, as the assertions show.
        /// </summary>
        private static List<string> Tags(ctrlDiagnosisGrid g) => Enumerable.Range(1, g.FlexGrid.Rows.Count - 1).Select(r => g.FlexGrid[r, "Device tag"] + "=" + g.FlexGrid[r, "Status"]).ToList();

        /// <summary>
        /// An empty DeviceName with every state on filters nothing.
        /// </summary>
        private static FilterSettings States(bool on) => new FilterSettings { DeviceName = "", StateActiveChecked = on, StatePassiveChecked = on, StateCheckFunctionChecked = on,
            StateOutOfSpecChecked = on, StateMaintenanceChecked = on, StateFailureChecked = on, StateNotSupportedChecked = on };

        /// <summary>
        /// By the expected rows, DIAGNOSIS_ACTIVE shows as 0, FAILURE as 3, NOT_SUPPORTED as 255
        /// and CHECK_FUNCTION as 7. A name filter of "%" keeps only T%2, so the percent sign
        /// matches itself and not any text. ShowLastState keeps one row per node, and a new report
        /// for node 1 moves its row to the end with the new state.
        /// </summary>
        [Fact]
        public void FilterSettingsBecomeRowFilters()
        {
            var grid = Open(Addin(), out _);
            Assert.Equal(new[] { "T1=0", "T1=3", "T%2=255", "X3=7" }, Tags(grid));
            var f = States(false); f.StateFailureChecked = f.StateNotSupportedChecked = true;
            grid.SetFilterSettings(f);
            Assert.Equal(new[] { "T1=3", "T%2=255" }, Tags(grid));
            f = States(true); f.DeviceName = "%";
            grid.SetFilterSettings(f);
            Assert.Equal(new[] { "T%2=255" }, Tags(grid));
            f = States(true); f.ShowLastState = true;
            grid.SetFilterSettings(f);
            Assert.Equal(new[] { "T1=3", "T%2=255", "X3=7" }, Tags(grid));
            F.Report("1", "T1", S.DIAGNOSIS_ACTIVE, 5);
            Assert.Equal(new[] { "T%2=255", "X3=7", "T1=0" }, Tags(grid));
            Assert.Empty(F.Errors);
        }

        /// <summary>
        /// The first add-in unloads with no view open, so the next instance shows nothing. The
        /// third unloads with its reopened view still open, so the next instance shows that view
        /// once, with the load parameter.
        /// </summary>
        [Fact]
        public void ReopenedViewKeepsFilterAndIsReopenedAtStart()
        {
            Assert.True(Addin().Unload());
            ((IPACTwareUIKernelEvents)Addin()).OnInitialisedFinished();
            Assert.Empty(Shown);
            var addin = Addin();
            var grid = Open(addin, out var view);
            // Name "T" keeps T1 and T%2, and the state filter then drops T1, leaving only T%2 once
            // the view is reopened.
            var f = States(false); f.StateNotSupportedChecked = true; f.DeviceName = "T";
            grid.SetFilterSettings(f);
            Assert.True(view.Unload());
            grid = Open(addin, out view);
            ((Control)view).CreateControl();
            Assert.Equal(new[] { "T%2=255" }, Tags(grid));
            Assert.True(addin.Unload());
            var next = Addin();
            ((IPACTwareUIKernelEvents)next).OnInitialisedFinished();
            Assert.Equal(new[] { Load }, Shown);
            Assert.Empty(F.Errors);
        }
    }
}
