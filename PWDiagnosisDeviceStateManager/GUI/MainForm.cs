/*
 * Shows the host project's device nodes as a tree grid (fgTree) and the protocols the Manager
 * collected in a second grid (fgProtocols), lets the user tick devices, and starts one-shot or
 * cyclic diagnosis scans through the host's IPACTwareDiagnosis interface.
 * IPACTwareControl_Initialise hooks host events and calls RebuildNodesAndGrids, which builds a new
 * Manager, fills both grids and restores selections; MainForm_Load then restores window, column
 * and sort layout from the registry. Manager and host events may arrive off the UI thread and are
 * re-posted with BeginInvoke before touching the grids. Row styles are recomputed by
 * UpdateDsmNodeRowStyle under a shared lock, and PrepareToRelease persists state and unhooks
 * everything on unload.
 */
namespace PWDiagnosisDeviceStateManager.GUI {
    using C1.Win.C1FlexGrid;
    using PWCommon;
    using PWID;
    using PWUtil4;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Drawing;
    using System.Globalization;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using Traversable = PWDiagnosisDeviceStateManager.BusinessObjects.Traversable;

    /// <summary>
    /// Implementing the project node event interfaces lets the form add itself as an event sink on
    /// every device project node it shows; of those callbacks only OnAddress and OnSetTagname
    /// change the grid, the rest have empty bodies.
    /// </summary>
    public class MainForm : ctrlPWBase, IPACTwareProjectNodeEvents, IPACTwareProjectNodeEvents3 {
        // Strings for CellStyles
        private const string CSTYLE_OFFLINE = "NORMAL";
        /// <summary>
        /// Names of cell styles looked up by name in fgTree.Styles; they have to match styles in
        /// the grid's style set loaded from the resources, because the constructor and
        /// UpdateDsmNodeRowStyle index Styles by these strings without creating them.
        /// </summary>
        private const string CSTYLE_NORMAL = "NORMAL";
        private const string CSTYLE_ONLINE = "ONLINE";
        private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";
        /// <summary>
        /// Bold style given to the row of the node that is being scanned at the moment, set by
        /// UpdateDsmNodeRowStyle when the node's IsCurrentlyScanned flag is true and the node is
        /// connected.
        /// </summary>
        private const string CSTYLE_SCAN_HIGHLIGHT = "SCANHIGHLIGHT";
        private System.Windows.Forms.Panel panelButtons;
        private System.Windows.Forms.GroupBox groupBoxProtocols;
        private System.Windows.Forms.GroupBox groupBoxTreeDisplay;
        private C1.Win.C1FlexGrid.C1FlexGrid fgProtocols;
        private C1.Win.C1FlexGrid.C1FlexGrid fgTree;
        private System.Windows.Forms.GroupBox gbSelection;

        /// <summary>
        /// The two scan flags turn the read buttons into toggles: while a flag is true the matching
        /// button cancels the update instead of starting one; OnDiagnosisUpdateFinished clears
        /// both.
        /// </summary>
        private bool mIsCyclicalScanActive = false;
        private bool mIsOneShotScanActive = false;
        /// <summary>
        /// Root of the Manager's node tree, kept so fgProtocols_CellChanged can pass it to
        /// SelectByProtocol; replaced on every rebuild.
        /// </summary>
        private Traversable mRootNode;
        private PWDiagnosisDeviceStateManager.BusinessObjects.Manager mManager;
        /// <summary>
        /// True only while ReselectProtocol writes a protocol checkbox, so the resulting
        /// fgProtocols_CellChanged updates SelectedProtocols but does not call SelectByProtocol
        /// again.
        /// </summary>
        private bool OnGoingReselection = false;
        private AddinBase mAddinBase;
        private System.Windows.Forms.ImageList mImageList;
        private System.Windows.Forms.ToolTip mToolTip;
        /// <summary>
        /// Indices into mImageList, in the key order set in InitializeComponent (0 connected, 1 not
        /// connected, 2 unknown, 3 connected online, 4 header icon). The same numbers are written
        /// to the ONLINESTATE_SORT column as sort keys.
        /// </summary>
        private const int mStateConnectedOffline = 0;
        private const int mStateNoConnection = 1;
        private const int mStateUnknown = 2;
        private const int mStateConnectedOnline = 3;
        /// <summary>
        /// Index of the image shown in the header cell of the online state column instead of a
        /// caption text.
        /// </summary>
        private const int mOnlineState = 4;
        /// <summary>
        /// Fixed row layout of fgTree: row 0 is the title bar, row 1 a zero-height dummy node
        /// created by ShowTree, and device rows start at row 2.
        /// </summary>
        private const int DUMMY_ROOT_NODE_ROW_INDEX = 1;
        private const int FIRST_NODE_ROW_INDEX = 2;
        private const int TITLE_BAR_ROW_INDEX = 0;
        private System.Windows.Forms.Panel panelStatusBar;
        private System.Windows.Forms.StatusStrip statusStrip;
        private System.Windows.Forms.Panel panelMain;
        private System.Windows.Forms.Panel panelSubstructure;
        private System.Windows.Forms.Panel panelProtocolSection;
        private System.Windows.Forms.Panel panelGrids;
        private System.Windows.Forms.Panel panelBody;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelCylceCount;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelLastCycleTime;
        /// <summary>
        /// Cycle statistics shown in the status strip; all of them are reset when a cyclic scan
        /// starts, and mIsFirstCycle makes the first finished cycle set the minimum because the
        /// minimum starts at 0.
        /// </summary>
        private int mCycleCount = 0;
        private double mCycleTimeRequired = 0;
        private double mCycleTimeRequiredMax = 0;
        private double mCycleTimeRequiredMin = 0;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelMinCycleTime;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelMaxCycleTime;
        private bool mIsFirstCycle = true;
        private IPACTwareWindow mPactwareWindow;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Row index under the mouse at the last MouseDown, -1 before any click; the double-click
        /// handlers act only when it is greater than 0.
        /// </summary>
        private int mLastClickedRowIndex = -1;
        private IPACTwareDescriptor mStateViewAddin;
        /// <summary>
        /// Node of the last left-clicked device row; RemoveScanHighLightFromRows(true) re-selects
        /// its row after a scan ends.
        /// </summary>
        private PWDiagnosisDeviceStateManager.BusinessObjects.Node mLastClickedNode;
        private PWUtil4.ButtonLibrary.CommandButton bCloseShowStateView;
        private System.Windows.Forms.GroupBox groupBoxSummary;
        private System.Windows.Forms.PictureBox pictureBoxSummary;
        private System.Windows.Forms.Label labelSummary;
        private PWUtil4.ButtonLibrary.CommandButton bSelectNone;
        private PWUtil4.ButtonLibrary.CommandButton bSelectAll;
        private System.Windows.Forms.GroupBox gbAction;
        /// <summary>
        /// Five role flags: element k is true when the host's UserRole as an integer is at least k
        /// + 1, so role 3 gives true, true, true, false, false.
        /// </summary>
        private bool[] m_UserFlags = new bool[5];
        private System.Windows.Forms.Label labelCycicalSeconds;
        private System.Windows.Forms.NumericUpDown numericUpDown;
        private PWUtil4.ButtonLibrary.CommandButton bReadDeviceStateCyclical;
        private PWUtil4.ButtonLibrary.CommandButton bReadDeviceState;
        /// <summary>
        /// Read-only from outside; only this class can set it.
        /// </summary>
        public bool ShowStateViewAddin { get; private set; }

        // Variable for translation
        private string mCycleCountText = "Count of completed cycles:";

        /// <summary>
        /// English defaults; SetLanguage replaces them with translated texts, and the {0}
        /// placeholders receive a cycle time formatted with one decimal in the add-in's selected
        /// culture.
        /// </summary>
        private string mCycleCountTooltip = "Total number of completed cycles";
        private string mCycleTimeReallyRequiredText = "Last cycle time: {0} s";
        private string mCycleTimeReallyRequiredTooltip = "The time the last cycle consumed";
        private string mCycleTimeMinText = "Shortest cycle time: {0} s";
        private string mCycleTimeMinTooltip = "The shortest time a cycle consumed";
        private string mCycleTimeMaxText = "Longest cycle time: {0} s";
        private string mCycleTimeMaxTooltip = "The longest time a cycle consumed";
        /// <summary>
        /// Set in IPACTwareControl_Initialise when the window was opened through the view menu;
        /// LoadSelectedNodesAndRegisterManagerEvents uses it to decide between restoring saved
        /// selections and selecting all nodes.
        /// </summary>
        private bool mIsStartedViaMenuView;
        private static int mCountRefreshRowCalls;

        // column names in fgProtocoll
        private enum Columns {
            /// <summary>
            /// Each value is both the column index used in (int) casts and, through ToString, the
            /// column name used as a key, so the grid's column names must equal these member names.
            /// The *_SORT columns hold numeric keys used when sorting the STATUS, ONLINESTATE and
            /// ADDRESS columns.
            /// </summary>
            SELECTED = 1,
            NAME = 2,
            ADDRESS = 3,
            ONLINESTATE = 4,
            STATUS = 5,
            TIMESTAMP = 6,
            DEVICETYPE = 7,
            ONLINESTATE_SORT = 8,
            STATUS_SORT = 9,
            ADDRESS_SORT = 10
        }
        /// <summary>
        /// Name of the displayed column the tree is sorted by (never a *_SORT name) and its order;
        /// both are written to and read from the registry and re-applied after every rebuild.
        /// </summary>
        private string mSortColumnName = string.Empty;
        private SortFlags mSortOrder = SortFlags.Ascending;
        /// <summary>
        /// Translated name of the online state column, needed because that column's header shows an
        /// icon and has no caption; ShowTitleBarContextMenu uses it as the menu text.
        /// </summary>
        private string mOnlineStateColumnName = "Online state";
        /// <summary>
        /// Nodes handed to the last started scan, in the order the Manager returned them; Reset
        /// clears it.
        /// </summary>
        private List<PWDiagnosisDeviceStateManager.BusinessObjects.Traversable> mNodesToScanSorted = new List<PWDiagnosisDeviceStateManager.BusinessObjects.Traversable>();

        /// <summary>
        /// Lock shared by HighLightCurrentlyScannedNode, RemoveScanHighLightFromRows and
        /// UpdateDsmNodeRowStyle; those methods call each other while holding it, which works
        /// because Monitor locks in .NET are reentrant on the same thread.
        /// </summary>
        private object mProtectUpdateOfConnectState = new object();
        private string mLastClickedNodeStyleName = string.Empty;
        /// <summary>
        /// Start out as the design-time AutoScaleDimensions 6 by 13;
        /// UpdateAutoScrollMinSizeToCurrentFontScaling overwrites them with the ratio of current to
        /// design-time dimensions.
        /// </summary>
        private float mCurrentAutoScaleDimensionsFactorXAtDesignTime = 6F;
        private float mCurrentAutoScaleDimensionsFactorYAtDesignTime = 13F;
        #region Ctor

        /// <summary>
        /// InitializeComponent has to run first because every following statement uses the
        /// designer-created grid, image list and styles.
        /// </summary>
        public MainForm() {
            InitializeComponent();

            // Style and header image setup is wrapped so that an exception here leaves the control
            // usable; any failure is ignored.
            try {
                this.fgTree.Enter += new EventHandler(this.fgTree_Enter);
                this.fgTree.Leave += new EventHandler(this.fgTree_Leave);

                // Keeps the NORMAL style's font size but switches the family to Tahoma; this must
                // precede SetOnlineStylesToFlexGrid, which derives the bold styles from this font.
                this.fgTree.Styles[CSTYLE_NORMAL].Font = new Font("Tahoma", this.fgTree.Styles[CSTYLE_NORMAL].Font.Size);
                this.SetOnlineStylesToFlexGrid();
                // The online state header cell shows the image at index mOnlineState instead of
                // text.
                this.fgTree.SetCellImage(TITLE_BAR_ROW_INDEX, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, mImageList.Images[mOnlineState]);
            } catch(Exception) {}

            //Use your own Highlight style
            this.ChangeHighlightStyle(false);
        }

        #endregion Ctor

        #region Control lifetime management

        /// <summary>
        /// Entry point called by the host after construction; it stores the host objects, hooks the
        /// host diagnosis events and then builds the grids, so RebuildNodesAndGrids runs only after
        /// mAddinBase is set.
        /// </summary>
        public override bool IPACTwareControl_Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, string typinfo) {
            // The event sink may not be a window; mPactwareWindow then stays null and SetLanguage
            // skips setting the caption.
            this.mPactwareWindow = eventsink as IPACTwareWindow;
            base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            // A srcobj that is not an AddinBase throws InvalidCastException here; everything after
            // this line depends on mAddinBase.
            this.mAddinBase = (AddinBase)srcobj;
            this.mAddinBase.DeviceStateManagerWndId = ((IPACTwareDescriptor)eventsink).id;
            // Marks a window opened from the view menu, which changes the selection rules applied
            // on first display.
            if(typinfo == AddinBase.CUIPWDIAGNOSTICSCANPLUGINLOAD_VIA_VIEW_MENU) {
                this.mIsStartedViaMenuView = true;
            }
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).OnDiagnosisUpdateFinished += new OnDiagnosisUpdateFinishedEventHandler(this.OnDiagnosisUpdateFinished);
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).OnDiagnosisUpdateCycleFinished += new OnDiagnosisUpdateCycleFinishedEventHandler(this.OnDiagnosisUpdateCycleFinished);
            // Uses the system menu font in regular style for the whole control; OnFontChanged then
            // rebuilds the bold grid styles from it.
            this.Font = new Font(SystemInformation.MenuFont, FontStyle.Regular);
            IPACTwareAddinCollection addins = this.mAddinBase.PwuiKernel as IPACTwareAddinCollection;
            // Looks up the state view add-in by its identifier; the button that opens it is
            // enabled only when the add-in is loaded now, and the click handler looks it up again.
            this.mStateViewAddin = addins.Item("{C8AC2041-0BCB-4268-84CE-E226F7734521}");
            this.bCloseShowStateView.Enabled = this.mStateViewAddin != null;
            // Builds the Manager and both grids before SetLanguage, because SetLanguage writes
            // captions of grid columns that must already exist.
            this.RebuildNodesAndGrids();
            this.SetLanguage();
            // Each flag compares the integer value of the user role with a fixed threshold from 1
            // to 5.
            this.m_UserFlags[0] = (int)this.mAddinBase.PWBO.UserRole >= 1;
            this.m_UserFlags[1] = (int)this.mAddinBase.PWBO.UserRole >= 2;
            this.m_UserFlags[2] = (int)this.mAddinBase.PWBO.UserRole >= 3;
            this.m_UserFlags[3] = (int)this.mAddinBase.PWBO.UserRole >= 4;
            this.m_UserFlags[4] = (int)this.mAddinBase.PWBO.UserRole >= 5;
            // The stored value must lie in the NumericUpDown range of 1 to 99999, or setting Value
            // throws ArgumentOutOfRangeException; with no registry value the default decimal(10,
            // 0, 0, false, 1) is 1.0.
            this.numericUpDown.Value = this.ReadCycleTimeFromRegistry();
            // These grid events are hooked here rather than in InitializeComponent;
            // PrepareToRelease removes the double-click and before-sort handlers again.
            this.fgTree.BeforeDoubleClick += new BeforeMouseDownEventHandler(fgTree_BeforeDoubleClick);
            this.fgTree.BeforeSort += new SortColEventHandler(fgTree_BeforeSort);
            this.fgTree.AfterSort += new SortColEventHandler(fgTree_AfterSort);
            this.AdjustSummaryPictureBoxPosition();
            return true;
        }

        /// <summary>
        /// Creates bold copies of the NORMAL font for the online, online-highlight and
        /// scan-highlight styles; called from the constructor and from OnFontChanged so the bold
        /// styles follow font changes.
        /// </summary>
        private void SetOnlineStylesToFlexGrid() {
            this.fgTree.Styles[CSTYLE_ONLINE].Font = new Font(this.fgTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            this.fgTree.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(this.fgTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            this.fgTree.Styles[CSTYLE_SCAN_HIGHLIGHT].Font = new Font(this.fgTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
        }

        /// <summary>
        /// Sets the style of the highlighted row to something like Inactive or Keeps the style according to 'activated'.
        /// </summary>
        /// <param name="activated">True if the Style for an active grid should be used</param>
        private void ChangeHighlightStyle(bool activated) {
            // The first call stores a copy of the grid's own Highlight style; later calls reuse
            // it, so the original colours survive the switches to the inactive look.
            if(!this.fgTree.Styles.Contains("_HighlightOriginal")) {
                //Keep the original Style
                this.fgTree.Styles.Add("_HighlightOriginal", this.fgTree.Styles.Highlight);
            }
            // The inactive variant uses control colours, so a selected row looks dimmed while the
            // grid has no focus.
            if(!this.fgTree.Styles.Contains("_HighlightInactive")) {
                CellStyle inactive = this.fgTree.Styles.Add("_HighlightInactive", this.fgTree.Styles.Highlight);
                inactive.BackColor = SystemColors.Control;
                inactive.ForeColor = SystemColors.WindowText;
                inactive.Border.Color = SystemColors.ControlLightLight;
                inactive.Border.Direction = BorderDirEnum.Vertical;
            }
            // Only back colour, fore colour, border colour and border direction are copied onto
            // the existing Highlight style; its other properties remain as they are.
            CellStyle styleToUse = activated ? this.fgTree.Styles["_HighlightOriginal"] :
                                               this.fgTree.Styles["_HighlightInactive"];

            this.fgTree.Styles.Highlight.BackColor = styleToUse.BackColor;
            this.fgTree.Styles.Highlight.ForeColor = styleToUse.ForeColor;
            this.fgTree.Styles.Highlight.Border.Color = styleToUse.Border.Color;
            this.fgTree.Styles.Highlight.Border.Direction = styleToUse.Border.Direction;
        }

        /// <summary>
        /// Focus entering the grid restores the original highlight colours; Leave switches back to
        /// the inactive variant.
        /// </summary>
        private void fgTree_Enter(object sender, EventArgs e) {
            this.ChangeHighlightStyle(true);
        }

        private void fgTree_Leave(object sender, EventArgs e) {
            this.ChangeHighlightStyle(false);
        }

        /// <summary>
        /// Reads the cycle time in seconds from the add-in's key under LocalMachine with a default
        /// of 1.0; a stored string is converted with the current culture, matching the way
        /// SaveCycleTimeToRegistry writes it.
        /// </summary>
        private decimal ReadCycleTimeFromRegistry() {
            return Convert.ToDecimal(clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, @"Software\PACTware\PACTware 4.0\", @"PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}", "CycleTime", new decimal(10, 0, 0, false, 1)));
        }

        /// <summary>
        /// Raised by the host after every cycle of a cyclic scan, possibly on another thread; the
        /// call is re-posted to the UI thread before labels and grid rows are touched.
        /// </summary>
        private void OnDiagnosisUpdateCycleFinished(object sender, IOnDiagnosisUpdateCycleFinishedEventArgs e) {
            modDebug.TraceIn();
            if(this.InvokeRequired) {
                OnDiagnosisUpdateCycleFinishedEventHandler d = new OnDiagnosisUpdateCycleFinishedEventHandler(this.OnDiagnosisUpdateCycleFinished);
                this.BeginInvoke(d, sender, e);
            } else {
                // Converts milliseconds to seconds rounded to one decimal, with halves rounded
                // away from zero: 1250 ms gives 1.25 s and then 1.3 s.
                double timeRounded = Math.Round(Convert.ToDouble(e.CycleTimeReallyRequired) / 1000.0, 1, MidpointRounding.AwayFromZero);
                // Formats with the culture of the add-in's selected language, so a culture with a
                // comma decimal separator shows 1,3.
                string timeText = timeRounded.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat);
                this.toolStripStatusLabelLastCycleTime.Text = string.Format(mCycleTimeReallyRequiredText, timeText);

                // Pre-increment, so the label shows 1 after the first finished cycle.
                this.toolStripStatusLabelCylceCount.Text = this.mCycleCountText + " " + (++mCycleCount);

                // The minimum starts at 0, so without mIsFirstCycle no real cycle time would be
                // lower; the first cycle always sets it and clears the flag.
                if(this.mCycleTimeRequiredMin > timeRounded || this.mIsFirstCycle) {
                    this.mCycleTimeRequiredMin = timeRounded;
                    this.toolStripStatusLabelMinCycleTime.Text = string.Format(mCycleTimeMinText, timeText);
                    this.mIsFirstCycle = false;
                }

                // The maximum starts at 0, so the first cycle longer than 0.0 s sets it; a cycle
                // that rounds to 0.0 leaves the label unchanged.
                if(this.mCycleTimeRequiredMax < timeRounded) {
                    this.mCycleTimeRequiredMax = timeRounded;
                    this.toolStripStatusLabelMaxCycleTime.Text = string.Format(mCycleTimeMaxText, timeText);
                }

                // Between cycles the scan highlight is removed without re-selecting the last
                // clicked row, since the next cycle will highlight rows again.
                RemoveScanHighLightFromRows(false);
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Raised when a scan ends or is cancelled; re-posted to the UI thread, then both scan
        /// modes are reset together, whichever one was running.
        /// </summary>
        private void OnDiagnosisUpdateFinished(object sender, IOnDiagnosisUpdateFinishedEventArgs e) {
            modDebug.TraceIn();
            if(this.InvokeRequired) {
                OnDiagnosisUpdateFinishedEventHandler d = new OnDiagnosisUpdateFinishedEventHandler(this.OnDiagnosisUpdateFinished);
                this.BeginInvoke(d, sender, e);
            } else {
                this.mIsCyclicalScanActive = false;
                this.mIsOneShotScanActive = false;
                // Both flags were just set to false, so both buttons get their start texts back.
                this.SetOneShotButtonText(mIsCyclicalScanActive);
                this.SetReadCyclicalButtonText(mIsOneShotScanActive);
                this.EnableDisableControlsForCyclicScan(true);
                this.EnableDisableControlsForOneShotScan(true);
                // Passing true re-selects the last clicked device row once no scan is running.
                RemoveScanHighLightFromRows(true);
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Called by the Manager before each node is scanned; on the UI thread it moves the scan
        /// highlight to that node.
        /// </summary>
        private void BeforeStartDiagnosisUpdate(object sender, PWDiagnosisDeviceStateManager.BusinessObjects.Node node) {
            modDebug.TraceIn();
            if(this.InvokeRequired) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate d = new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(BeforeStartDiagnosisUpdate);
                this.BeginInvoke(d, sender, node);
            } else {
                HighLightCurrentlyScannedNode(node);
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Places the icon 2 pixels right of the label's end and 2 pixels above its top, so it must
        /// be called again whenever the label text, and with it the width, changes.
        /// </summary>
        private void AdjustSummaryPictureBoxPosition() {
            int x;
            int y;

            Point labelSummaryLocation = this.labelSummary.Location;
            x = labelSummaryLocation.X + this.labelSummary.Width + 2;
            y = this.labelSummary.Location.Y - 2;
            this.pictureBoxSummary.Location = new Point(x, y);
        }

        /// <summary>
        /// Setting Rows.Count to 1 drops every row but the header, so a rebuild starts from empty
        /// grids; the tree lines and indentation are drawn in the NAME column.
        /// </summary>
        private void SetupFlexGrids() {
            this.fgProtocols.Rows.Count = 1;
            this.fgProtocols.SelectionMode = SelectionModeEnum.ListBox;

            this.fgTree.Rows.Count = 1;
            this.fgTree.SelectionMode = SelectionModeEnum.ListBox;
            this.fgTree.Tree.Column = (int)Columns.NAME;
        }

        /// <summary>
        /// Adds one unticked row per collected protocol with the protocol object as UserData, which
        /// GetSelectedProtocols and GetRowForUserData read back.
        /// </summary>
        private void ShowProtocols() {
            // CellChanged is unhooked while rows are filled, otherwise writing the SELECTED cell
            // would run fgProtocols_CellChanged and SelectByProtocol for each protocol; the -=
            // also removes the designer's subscription, so one handler remains after the +=.
            this.fgProtocols.CellChanged -= new RowColEventHandler(this.fgProtocols_CellChanged);
            Row r;
            foreach(IPACTwareProtocol p in this.mManager.CollectedProtocols) {
                // Captured before Add, so it equals the index of the row being added.
                int row = this.fgProtocols.Rows.Count;
                r = this.fgProtocols.Rows.Add();
                r.UserData = p;
                this.fgProtocols[row, (int)Columns.SELECTED] = false;
                this.fgProtocols[row, (int)Columns.NAME] = p.Name;
            }
            this.fgProtocols.CellChanged += new RowColEventHandler(this.fgProtocols_CellChanged);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            // Only the designer container is disposed here; host and Manager event handlers are
            // removed in PrepareToRelease.
            if(disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion Control lifetime management

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.panelButtons = new System.Windows.Forms.Panel();
            this.bCloseShowStateView = new PWUtil4.ButtonLibrary.CommandButton();
            this.gbSelection = new System.Windows.Forms.GroupBox();
            this.bSelectNone = new PWUtil4.ButtonLibrary.CommandButton();
            this.bSelectAll = new PWUtil4.ButtonLibrary.CommandButton();
            this.groupBoxSummary = new System.Windows.Forms.GroupBox();
            this.pictureBoxSummary = new System.Windows.Forms.PictureBox();
            this.labelSummary = new System.Windows.Forms.Label();
            this.gbAction = new System.Windows.Forms.GroupBox();
            this.bReadDeviceStateCyclical = new PWUtil4.ButtonLibrary.CommandButton();
            this.labelCycicalSeconds = new System.Windows.Forms.Label();
            this.numericUpDown = new System.Windows.Forms.NumericUpDown();
            this.bReadDeviceState = new PWUtil4.ButtonLibrary.CommandButton();
            this.groupBoxProtocols = new System.Windows.Forms.GroupBox();
            this.fgProtocols = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.groupBoxTreeDisplay = new System.Windows.Forms.GroupBox();
            this.fgTree = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.mImageList = new System.Windows.Forms.ImageList(this.components);
            this.mToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.panelStatusBar = new System.Windows.Forms.Panel();
            this.statusStrip = new System.Windows.Forms.StatusStrip();
            this.toolStripStatusLabelCylceCount = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelLastCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelMinCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelMaxCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.panelMain = new System.Windows.Forms.Panel();
            this.panelBody = new System.Windows.Forms.Panel();
            this.panelGrids = new System.Windows.Forms.Panel();
            this.panelSubstructure = new System.Windows.Forms.Panel();
            this.panelProtocolSection = new System.Windows.Forms.Panel();
            this.panelButtons.SuspendLayout();
            this.gbSelection.SuspendLayout();
            this.groupBoxSummary.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSummary)).BeginInit();
            this.gbAction.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown)).BeginInit();
            this.groupBoxProtocols.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.fgProtocols)).BeginInit();
            this.groupBoxTreeDisplay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.fgTree)).BeginInit();
            this.panelStatusBar.SuspendLayout();
            this.statusStrip.SuspendLayout();
            this.panelMain.SuspendLayout();
            this.panelBody.SuspendLayout();
            this.panelGrids.SuspendLayout();
            this.panelSubstructure.SuspendLayout();
            this.panelProtocolSection.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelButtons
            // 
            this.panelButtons.Controls.Add(this.bCloseShowStateView);
            this.panelButtons.Controls.Add(this.gbSelection);
            this.panelButtons.Controls.Add(this.groupBoxSummary);
            this.panelButtons.Controls.Add(this.gbAction);
            resources.ApplyResources(this.panelButtons, "panelButtons");
            this.panelButtons.Name = "panelButtons";
            // 
            // bCloseShowStateView
            // 
            resources.ApplyResources(this.bCloseShowStateView, "bCloseShowStateView");
            this.bCloseShowStateView.Name = "bCloseShowStateView";
            this.bCloseShowStateView.UseVisualStyleBackColor = true;
            this.bCloseShowStateView.Click += new System.EventHandler(this.bCloseShowStateView_Click);
            // 
            // gbSelection
            // 
            resources.ApplyResources(this.gbSelection, "gbSelection");
            this.gbSelection.Controls.Add(this.bSelectNone);
            this.gbSelection.Controls.Add(this.bSelectAll);
            this.gbSelection.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbSelection.Name = "gbSelection";
            this.gbSelection.TabStop = false;
            // 
            // bSelectNone
            // 
            resources.ApplyResources(this.bSelectNone, "bSelectNone");
            this.bSelectNone.Name = "bSelectNone";
            this.bSelectNone.Click += new System.EventHandler(this.bSelectNone_Click);
            // 
            // bSelectAll
            // 
            resources.ApplyResources(this.bSelectAll, "bSelectAll");
            this.bSelectAll.Name = "bSelectAll";
            this.bSelectAll.Click += new System.EventHandler(this.bSelectAll_Click);
            // 
            // groupBoxSummary
            // 
            resources.ApplyResources(this.groupBoxSummary, "groupBoxSummary");
            this.groupBoxSummary.Controls.Add(this.pictureBoxSummary);
            this.groupBoxSummary.Controls.Add(this.labelSummary);
            this.groupBoxSummary.Name = "groupBoxSummary";
            this.groupBoxSummary.TabStop = false;
            // 
            // pictureBoxSummary
            // 
            resources.ApplyResources(this.pictureBoxSummary, "pictureBoxSummary");
            this.pictureBoxSummary.Name = "pictureBoxSummary";
            this.pictureBoxSummary.TabStop = false;
            // 
            // labelSummary
            // 
            resources.ApplyResources(this.labelSummary, "labelSummary");
            this.labelSummary.Name = "labelSummary";
            // 
            // gbAction
            // 
            resources.ApplyResources(this.gbAction, "gbAction");
            this.gbAction.Controls.Add(this.bReadDeviceStateCyclical);
            this.gbAction.Controls.Add(this.labelCycicalSeconds);
            this.gbAction.Controls.Add(this.numericUpDown);
            this.gbAction.Controls.Add(this.bReadDeviceState);
            this.gbAction.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbAction.Name = "gbAction";
            this.gbAction.TabStop = false;
            // 
            // bReadDeviceStateCyclical
            // 
            resources.ApplyResources(this.bReadDeviceStateCyclical, "bReadDeviceStateCyclical");
            this.bReadDeviceStateCyclical.Name = "bReadDeviceStateCyclical";
            this.bReadDeviceStateCyclical.Click += new System.EventHandler(this.bReadDeviceStateCyclical_Click);
            // 
            // labelCycicalSeconds
            // 
            resources.ApplyResources(this.labelCycicalSeconds, "labelCycicalSeconds");
            this.labelCycicalSeconds.Name = "labelCycicalSeconds";
            // 
            // numericUpDown
            // 
            resources.ApplyResources(this.numericUpDown, "numericUpDown");
            this.numericUpDown.Maximum = new decimal(new int[] {
            99999,
            0,
            0,
            0});
            this.numericUpDown.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericUpDown.Name = "numericUpDown";
            this.numericUpDown.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // bReadDeviceState
            // 
            resources.ApplyResources(this.bReadDeviceState, "bReadDeviceState");
            this.bReadDeviceState.Name = "bReadDeviceState";
            this.bReadDeviceState.Click += new System.EventHandler(this.bReadDeviceState_Click);
            // 
            // groupBoxProtocols
            // 
            this.groupBoxProtocols.Controls.Add(this.fgProtocols);
            resources.ApplyResources(this.groupBoxProtocols, "groupBoxProtocols");
            this.groupBoxProtocols.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxProtocols.Name = "groupBoxProtocols";
            this.groupBoxProtocols.TabStop = false;
            // 
            // fgProtocols
            // 
            resources.ApplyResources(this.fgProtocols, "fgProtocols");
            this.fgProtocols.ExtendLastCol = true;
            this.fgProtocols.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus;
            this.fgProtocols.Name = "fgProtocols";
            this.fgProtocols.Rows.DefaultSize = 17;
            this.fgProtocols.CellChanged += new C1.Win.C1FlexGrid.RowColEventHandler(this.fgProtocols_CellChanged);
            // 
            // groupBoxTreeDisplay
            // 
            this.groupBoxTreeDisplay.Controls.Add(this.fgTree);
            resources.ApplyResources(this.groupBoxTreeDisplay, "groupBoxTreeDisplay");
            this.groupBoxTreeDisplay.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxTreeDisplay.Name = "groupBoxTreeDisplay";
            this.groupBoxTreeDisplay.TabStop = false;
            // 
            // fgTree
            // 
            resources.ApplyResources(this.fgTree, "fgTree");
            this.fgTree.ExtendLastCol = true;
            this.fgTree.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.fgTree.Name = "fgTree";
            this.fgTree.Rows.DefaultSize = 17;
            this.fgTree.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.fgTree.ShowCellLabels = false;
            this.fgTree.StyleInfo = resources.GetString("fgTree.StyleInfo");
            this.fgTree.MouseDown += new System.Windows.Forms.MouseEventHandler(this.fgTree_MouseDown);
            this.fgTree.MouseMove += new System.Windows.Forms.MouseEventHandler(this.fgTree_MouseMove);
            this.fgTree.CellChanged += new C1.Win.C1FlexGrid.RowColEventHandler(this.fgTree_CellChanged);
            // 
            // mImageList
            // 
            this.mImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("mImageList.ImageStream")));
            this.mImageList.TransparentColor = System.Drawing.Color.Transparent;
            this.mImageList.Images.SetKeyName(0, "Connected.bmp");
            this.mImageList.Images.SetKeyName(1, "NotConnected.bmp");
            this.mImageList.Images.SetKeyName(2, "Unkown.ico");
            this.mImageList.Images.SetKeyName(3, "ConnectedOnline.bmp");
            this.mImageList.Images.SetKeyName(4, "connect16.ico");
            // 
            // panelStatusBar
            // 
            this.panelStatusBar.Controls.Add(this.statusStrip);
            resources.ApplyResources(this.panelStatusBar, "panelStatusBar");
            this.panelStatusBar.Name = "panelStatusBar";
            // 
            // statusStrip
            // 
            this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabelCylceCount,
            this.toolStripStatusLabelLastCycleTime,
            this.toolStripStatusLabelMinCycleTime,
            this.toolStripStatusLabelMaxCycleTime});
            resources.ApplyResources(this.statusStrip, "statusStrip");
            this.statusStrip.Name = "statusStrip";
            this.statusStrip.ShowItemToolTips = true;
            // 
            // toolStripStatusLabelCylceCount
            // 
            this.toolStripStatusLabelCylceCount.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right;
            this.toolStripStatusLabelCylceCount.Name = "toolStripStatusLabelCylceCount";
            resources.ApplyResources(this.toolStripStatusLabelCylceCount, "toolStripStatusLabelCylceCount");
            // 
            // toolStripStatusLabelLastCycleTime
            // 
            this.toolStripStatusLabelLastCycleTime.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right;
            this.toolStripStatusLabelLastCycleTime.Name = "toolStripStatusLabelLastCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelLastCycleTime, "toolStripStatusLabelLastCycleTime");
            // 
            // toolStripStatusLabelMinCycleTime
            // 
            this.toolStripStatusLabelMinCycleTime.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right;
            this.toolStripStatusLabelMinCycleTime.Name = "toolStripStatusLabelMinCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelMinCycleTime, "toolStripStatusLabelMinCycleTime");
            // 
            // toolStripStatusLabelMaxCycleTime
            // 
            this.toolStripStatusLabelMaxCycleTime.Name = "toolStripStatusLabelMaxCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelMaxCycleTime, "toolStripStatusLabelMaxCycleTime");
            // 
            // panelMain
            // 
            resources.ApplyResources(this.panelMain, "panelMain");
            this.panelMain.Controls.Add(this.panelBody);
            this.panelMain.Controls.Add(this.panelStatusBar);
            this.panelMain.Name = "panelMain";
            // 
            // panelBody
            // 
            resources.ApplyResources(this.panelBody, "panelBody");
            this.panelBody.Controls.Add(this.panelGrids);
            this.panelBody.Controls.Add(this.panelButtons);
            this.panelBody.Name = "panelBody";
            // 
            // panelGrids
            // 
            this.panelGrids.Controls.Add(this.panelSubstructure);
            this.panelGrids.Controls.Add(this.panelProtocolSection);
            resources.ApplyResources(this.panelGrids, "panelGrids");
            this.panelGrids.Name = "panelGrids";
            // 
            // panelSubstructure
            // 
            this.panelSubstructure.Controls.Add(this.groupBoxTreeDisplay);
            resources.ApplyResources(this.panelSubstructure, "panelSubstructure");
            this.panelSubstructure.Name = "panelSubstructure";
            // 
            // panelProtocolSection
            // 
            this.panelProtocolSection.Controls.Add(this.groupBoxProtocols);
            resources.ApplyResources(this.panelProtocolSection, "panelProtocolSection");
            this.panelProtocolSection.Name = "panelProtocolSection";
            // 
            // MainForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panelMain);
            this.Name = "MainForm";
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.panelButtons.ResumeLayout(false);
            this.panelButtons.PerformLayout();
            this.gbSelection.ResumeLayout(false);
            this.groupBoxSummary.ResumeLayout(false);
            this.groupBoxSummary.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSummary)).EndInit();
            this.gbAction.ResumeLayout(false);
            this.gbAction.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown)).EndInit();
            this.groupBoxProtocols.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.fgProtocols)).EndInit();
            this.groupBoxTreeDisplay.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.fgTree)).EndInit();
            this.panelStatusBar.ResumeLayout(false);
            this.panelStatusBar.PerformLayout();
            this.statusStrip.ResumeLayout(false);
            this.statusStrip.PerformLayout();
            this.panelMain.ResumeLayout(false);
            this.panelBody.ResumeLayout(false);
            this.panelGrids.ResumeLayout(false);
            this.panelSubstructure.ResumeLayout(false);
            this.panelProtocolSection.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Cancels any running diagnosis update, then unloads through IPACTwareControl_Unload,
        /// which also runs PrepareToRelease.
        /// </summary>
        private void bClose_Click(object sender, System.EventArgs e) {
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
            this.IPACTwareControl_Unload();
        }

        /// <summary>
        /// Writes the cycle time as a string to the add-in's key under LocalMachine;
        /// ReadCycleTimeFromRegistry converts it back with the current culture.
        /// </summary>
        private void SaveCycleTimeToRegistry() {
            clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, @"Software\PACTware\PACTware 4.0\", @"PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}", "CycleTime", this.numericUpDown.Value.ToString());
        }

        /// <summary>
        /// Restores state after the control is shown. Selections are loaded first, the first-time
        /// flag is then cleared, and grid layouts are loaded before the sort settings because
        /// sorting looks columns up by name.
        /// </summary>
        private void MainForm_Load(object sender, System.EventArgs e) {
            this.SuspendLayout();

            // Also runs inside RebuildNodesAndGrids; the -=/+= pairs in that method keep each
            // Manager handler subscribed once.
            LoadSelectedNodesAndRegisterManagerEvents();

            // From now on LoadSelectedNodesAndRegisterManagerEvents restores saved selections
            // instead of selecting everything; PrepareToRelease sets the flag back to true.
            mAddinBase.IsShownForTheFirstTime = false;
            this.LoadDeviceStateManagerLayout();
            // The second argument identifies the grid's subkey;
            // SaveLayoutAndSortSettingsToRegistry writes to the same identifiers.
            this.LoadGridLayout(this.fgProtocols, "{B5B44029-9F4A-432f-8D5A-92A09DB9520E}");
            this.LoadGridLayout(this.fgTree, "{DA61887A-D21F-4312-94F9-051AC421EABE}");
            this.LoadSortSettings(this.fgTree, "{DA61887A-D21F-4312-94F9-051AC421EABE}");
            this.AdjustRowsSize();
            this.UpdateDeviceStateSummary();
            // Runs once per load, after layout restore, so the minimum scroll size matches the
            // current font scaling.
            this.UpdateAutoScrollMinSizeToCurrentFontScaling();
            this.ResumeLayout(false);
        }

        private void AdjustRowsSize() {
            this.fgProtocols.AutoSizeRows();
            this.fgTree.AutoSizeRows();
        }

        /// <summary>
        /// Scales AutoScrollMinSize by the current/design-time ratio of AutoScaleDimensions: with
        /// current dimensions 7.5 by 16.25 the factors are 1.25 and 1.25, so a minimum size of 400
        /// by 300 becomes 500 by 375. After the call the two fields hold these ratios, not
        /// design-time dimensions.
        /// </summary>
        private void UpdateAutoScrollMinSizeToCurrentFontScaling() {
            mCurrentAutoScaleDimensionsFactorXAtDesignTime = this.CurrentAutoScaleDimensions.Width / mCurrentAutoScaleDimensionsFactorXAtDesignTime;
            mCurrentAutoScaleDimensionsFactorYAtDesignTime = this.CurrentAutoScaleDimensions.Height / mCurrentAutoScaleDimensionsFactorYAtDesignTime;
            this.AutoScrollMinSize = new Size(Convert.ToInt32(this.AutoScrollMinSize.Width * mCurrentAutoScaleDimensionsFactorXAtDesignTime),
                                              Convert.ToInt32(this.AutoScrollMinSize.Height * mCurrentAutoScaleDimensionsFactorYAtDesignTime));
        }

        /// <summary>
        /// Removing each handler before adding it keeps a single subscription although the method
        /// runs both from RebuildNodesAndGrids and from MainForm_Load.
        /// </summary>
        private void LoadSelectedNodesAndRegisterManagerEvents() {
            this.mManager.DoRefreshEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.RefreshNecessaryHandler(this.RefreshRow);
            this.mManager.DoRefreshEvent += new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.RefreshNecessaryHandler(this.RefreshRow);
            this.mManager.ReselectProtocolEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.ReselectProtocolHandler(this.ReselectProtocol);
            this.mManager.ReselectProtocolEvent += new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.ReselectProtocolHandler(this.ReselectProtocol);
            this.mManager.BeforeStartDiagnosisUpdateEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(this.BeforeStartDiagnosisUpdate);
            this.mManager.BeforeStartDiagnosisUpdateEvent += new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(this.BeforeStartDiagnosisUpdate);

            // The first two conditions together mean the window was shown before, whatever the
            // menu flag; saved data is then loaded. A first showing not opened from the view menu
            // without saved data selects every node; a first showing with saved data loads it too.
            if((!this.mIsStartedViaMenuView && !this.mAddinBase.IsShownForTheFirstTime) ||
               (this.mIsStartedViaMenuView && !this.mAddinBase.IsShownForTheFirstTime) ||
               (this.mAddinBase.IsProjectLoaded && this.mManager.PersistentDataExists())) {
                this.mManager.LoadPersistentData();
            } else if(!this.mIsStartedViaMenuView && this.mAddinBase.IsShownForTheFirstTime && !this.mManager.PersistentDataExists()) {
                this.SelectAllNodes();
            } else if(this.mManager.PersistentDataExists()) {
                this.mManager.LoadPersistentData();
            }
            // Syncs each node's SortIndex with its current row.
            this.UpdateSortIndex();
        }

        /// <summary>
        /// Selects every device DTM node of the tree.
        /// </summary>
        private void SelectAllNodes() {
            // Delegates to the Manager, which marks its device nodes as selected.
            this.mManager.SelectAllNodes();
        }

        /// <summary>
        /// Stores each node row's current index in the node's SortIndex; called right before a scan
        /// reads CurrentlySelectedDeviceNodesSorted and after loading selections.
        /// </summary>
        private void UpdateSortIndex() {
            foreach(Row row in this.fgTree.Rows) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node node = row.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(node != null) {
                    node.SortIndex = row.Index;
                }
            }
        }

        /// <summary>
        /// Prefers the add-in's selected language LCID and falls back to the base control's value
        /// while the add-in or its language object is missing.
        /// </summary>
        public override int IPACTwareControl_Language {
            get {
                if(this.mAddinBase != null &&
                   this.mAddinBase.MainLanguage != null) {
                    return this.mAddinBase.MainLanguage.SelectedLCID;
                } else {
                    return base.IPACTwareControl_Language;
                }
            }
            // After storing the value, all texts are translated again.
            set {
                base.IPACTwareControl_Language = value;
                this.SetLanguage();
            }
        }

        /// <summary>
        /// Releases events and persists state before the base unload runs.
        /// </summary>
        public override bool IPACTwareControl_Unload() {
            PrepareToRelease();
            return base.IPACTwareControl_Unload();
        }

        /// <summary>
        /// Host diagnosis events are removed before the running update is cancelled, then grid
        /// handlers are removed and the Manager state, cycle time, layout and sort are saved.
        /// </summary>
        private void PrepareToRelease() {
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).OnDiagnosisUpdateFinished -= new OnDiagnosisUpdateFinishedEventHandler(this.OnDiagnosisUpdateFinished);
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).OnDiagnosisUpdateCycleFinished -= new OnDiagnosisUpdateCycleFinishedEventHandler(this.OnDiagnosisUpdateCycleFinished);
            // Removing a handler that is not subscribed is a no-op in .NET, so repeating this in
            // RememberSelectedNodesAndUnregisterEvents is harmless.
            this.mManager.BeforeStartDiagnosisUpdateEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(this.BeforeStartDiagnosisUpdate);
            (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
            this.fgTree.BeforeDoubleClick -= new BeforeMouseDownEventHandler(fgTree_BeforeDoubleClick);
            this.fgTree.BeforeSort -= new SortColEventHandler(fgTree_BeforeSort);
            // Has to run before the AddinBase reset below because it still uses mManager and the
            // host project.
            RememberSelectedNodesAndUnregisterEvents();
            this.SaveCycleTimeToRegistry();
            this.SaveLayoutAndSortSettingsToRegistry();
            // Resets the shared AddinBase state so the next window starts as a first showing with
            // no root node and no window id.
            this.mAddinBase.DeviceStateManagerWndId = String.Empty;
            this.mAddinBase.RootNode = null;
            this.mAddinBase.IsShownForTheFirstTime = true;
        }

        /// <summary>
        /// Persists node selections through the Manager, unhooks and disposes it and sets mManager
        /// to null; RebuildNodesAndGrids calls it first, so selections survive a rebuild and are
        /// reloaded afterwards. On the first build mManager is still null and that part is skipped.
        /// </summary>
        private void RememberSelectedNodesAndUnregisterEvents() {
            if(this.mManager != null) {
                this.mManager.SavePersistentData();
                this.mManager.DoRefreshEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.RefreshNecessaryHandler(this.RefreshRow);
                this.mManager.ReselectProtocolEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.ReselectProtocolHandler(this.ReselectProtocol);
                this.mManager.BeforeStartDiagnosisUpdateEvent -= new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(this.BeforeStartDiagnosisUpdate);
                this.mManager.Dispose();
                this.mManager = null;
            }
            // The host's node collection is indexed from 1 to Count; the event sinks are removed
            // from every project node in it, not only from the ones shown in the grid.
            if(this.mAddinBase.PWBO.Project() != null) {
                for(int i = 1; i <= this.mAddinBase.PWBO.Project().Collection.Count; ++i) {
                    IPACTwareProjectNode projectnode = this.mAddinBase.PWBO.Project().Collection.Item(i);
                    if(projectnode != null) {
                        projectnode.RemoveEventSink(this);
                        if(projectnode is IPACTwareProjectNode3) {
                            (projectnode as IPACTwareProjectNode3).RemoveEventSink3(this);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Both grids are saved under subkeys named by their identifiers below the add-in's key;
        /// the sort setting is stored only for the tree grid.
        /// </summary>
        private void SaveLayoutAndSortSettingsToRegistry() {
            string flexGridProtocolsGUIDPath = @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\{B5B44029-9F4A-432f-8D5A-92A09DB9520E}";
            this.SaveGridLayoutToRegistry(this.fgProtocols, flexGridProtocolsGUIDPath);

            string flexGridTreeGUIDPath = @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\{DA61887A-D21F-4312-94F9-051AC421EABE}";
            this.SaveGridLayoutToRegistry(this.fgTree, flexGridTreeGUIDPath);
            this.SaveSortSettings(flexGridTreeGUIDPath, this.mSortColumnName, (int)this.mSortOrder);

            this.SaveDeviceStateManagerLayout();
        }

        /// <summary>
        /// Saves position and size under CurrentUser; an exception is logged through the error
        /// handler and not rethrown.
        /// </summary>
        private void SaveDeviceStateManagerLayout() {
            string errorMsg;
            try {
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Position_X", this.Location.X);
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Position_Y", this.Location.Y);
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Width", this.Width);
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Height", this.Height);
            } catch(Exception e) {
                errorMsg = string.Format("Error occured in SaveDeviceStateManagerLayout of '{0}'", this.GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, errorMsg + Environment.NewLine + e.ToString());
            }
        }

        /// <summary>
        /// Stores every column, the fixed first one included, as name|width|visible| with visible
        /// written as 1 or 0: a hidden NAME column of width 120 after a visible column X of width
        /// 17 gives X|17|1|NAME|120|0|. LoadGridLayout parses this format.
        /// </summary>
        private void SaveGridLayoutToRegistry(C1FlexGrid grid, string subSection) {
            string errorMsg;
            string gridCols;
            int i;
            try {
                if(grid != null) {
                    gridCols = "";
                    for(i = 0; i < grid.Cols.Count; i++) {
                        gridCols = gridCols + grid.Cols[i].Name + "|" +
                                              grid.Cols[i].Width.ToString() + "|" +
                                              ((grid.Cols[i].Visible) ? "1" : "0") + "|";
                    }
                    clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", subSection, "ColWidth", gridCols);
                }
            } catch(Exception e) {
                errorMsg = string.Format("Error occured in SaveGridLayoutToRegistry of '{0}'", this.GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, errorMsg + Environment.NewLine + e.ToString());
            }
        }

        /// <summary>
        /// Stores the column name, a semicolon and the integer value of the SortFlags order in the
        /// ColSort value under CurrentUser.
        /// </summary>
        private void SaveSortSettings(string subSection, string sortColumnName, int sortOrder) {
            string saveValue = sortColumnName + ";" + sortOrder;
            clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", subSection, "ColSort", saveValue);
        }

        /// <summary>
        /// Loads the settings for the sorting of the given flexGrid. 
        /// 
        /// Settings which are saved are:
        /// - Sort column
        /// - Sort order
        /// </summary>
        private void LoadSortSettings(C1FlexGrid flexGrid, string flexGridUUID) {
            // Any exception while reading or applying the settings is logged and leaves an
            // unsorted state with ascending order.
            try {
                string sortSetting = "";
                string separator = "";
                // The user's setting under CurrentUser wins; only an empty result falls back to
                // the machine-wide default below the PWADDIN key.
                sortSetting = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColSort", "");
                // GetRegValue is given an empty default, so an empty string means neither location
                // has a value.
                if(sortSetting == "") {
                    sortSetting = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, @"Software\PACTware\PACTware 4.0\PWADDIN", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColSort", "");
                }
                if(sortSetting != "") {
                    // The first ';'-separated token is the column name and the second, read below,
                    // the order.
                    string sortColumnName = clsStringUtil.NextString(ref sortSetting, ";", ref separator, true);
                    Column sortColumn = null;
                    if(!String.IsNullOrEmpty(sortColumnName)) {
                        // The null check after this lookup covers a stored name the grid does not
                        // resolve to a column.
                        sortColumn = flexGrid.Cols[sortColumnName];
                    } else {
                        // An empty stored name falls back to a column named "Serial No".
                        sortColumn = flexGrid.Cols["Serial No"];
                    }

                    if(sortColumn != null) {
                        this.mSortColumnName = sortColumn.Name;
                    } else {
                        this.mSortColumnName = String.Empty;
                    }

                    try {
                        // The order token is parsed as a base-10 integer; any failure falls back
                        // to ascending.
                        this.mSortOrder = (SortFlags)Convert.ToInt32(clsStringUtil.NextString(ref sortSetting, ";", ref separator, true), 10);
                    } catch(Exception) {
                        this.mSortOrder = SortFlags.Ascending;
                    }
                } else {
                    this.mSortColumnName = String.Empty;
                    this.mSortOrder = SortFlags.Ascending;
                }

                // An empty column name leaves the tree unsorted and shows no glyph.
                if(!String.IsNullOrEmpty(this.mSortColumnName)) {
                    CellStyle sortStyle = this.fgTree.Styles.Fixed;
                    // Right-aligns images in the fixed style so the sort glyph sits at the right
                    // edge of the header cell.
                    sortStyle.ImageAlign = ImageAlignEnum.RightCenter;
                    // Sort applies the order through the *_SORT key columns where they exist.
                    Sort(this.mSortColumnName, this.mSortOrder, flexGrid);
                    GlyphEnum glyph = GlyphEnum.Ascending;
                    if(this.mSortOrder == SortFlags.Descending) {
                        glyph = GlyphEnum.Descending;
                    }
                    // Shows the ascending or descending glyph in the header of the sorted column.
                    this.fgTree.SetCellImage(TITLE_BAR_ROW_INDEX, this.fgTree.Cols[this.mSortColumnName].Index, this.fgTree.Glyphs[glyph]);
                }
            } catch(Exception ex) {
                (GlobalVariables.PWErrorHandler as IPACTwareLog).Add(this, PACTwareEnumLogTyp.ID_LOG_ERROR, "Error occurred while trying to load sort settings for Diagnosis state view!" + Environment.NewLine + ex.ToString());
                this.mSortColumnName = String.Empty;
                this.mSortOrder = SortFlags.Ascending;
            }
        }

        /// <summary>
        /// Uses the current position and size as defaults; a stored value that is not an int makes
        /// the cast throw, the exception is logged, and whatever was applied before it stays.
        /// </summary>
        private void LoadDeviceStateManagerLayout() {
            int iPosX, iPosY;
            string errorMsg;
            try {
                iPosX = (int)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Position_X", this.Location.X);
                iPosY = (int)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Position_Y", this.Location.Y);
                this.Location = new Point(iPosX, iPosY);

                this.Width = (int)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Width", this.Width);
                this.Height = (int)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                                                                                  "Height", this.Height);
            } catch(Exception e) {
                errorMsg = string.Format("Error occured in LoadDeviceStateManagerLayout of '{0}'", this.GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, errorMsg + Environment.NewLine + e.ToString());
            }
        }

        /// <summary>
        /// Reads name|width|visible| triples and applies them in order: the named column is moved
        /// to position i, given the width and shown or hidden. Parsing stops at the first triple
        /// with a non-numeric width, an unknown name or a visibility other than 0 or 1, or when i
        /// reaches the column count. For A|50|1|B|80|0| column A moves to 0 with width 50 and B to
        /// 1, hidden, with width 80.
        /// </summary>
        private void LoadGridLayout(C1FlexGrid gridData, string flexGridUUID) {
            try {
                string separator = "";
                int colWidth = 0;
                string widthText = "", colVisibleValueAsString = "";
                bool colVisible = false;
                Column col = null;
                // The user's layout under CurrentUser wins; an empty result falls back to the
                // machine-wide default.
                string gridCols = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, @"Software\PACTware\PACTware 4.0\Settings", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColWidth", "");
                if(gridCols=="") {
                    gridCols = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, @"Software\PACTware\PACTware 4.0\PWADDIN", @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColWidth", "");
                }
                int i = 0;
                // The loop ends when the string is used up, on a malformed triple, or once every
                // column position has been filled.
                while(gridCols != "") {
                    col = null;

                    // Each pass consumes three tokens, so an incomplete last triple yields empty
                    // tokens and ends the loop.
                    string colname = clsStringUtil.NextString(ref gridCols, "|", ref separator, true);
                    widthText = clsStringUtil.NextString(ref gridCols, "|", ref separator, true);
                    colVisibleValueAsString = clsStringUtil.NextString(ref gridCols, "|", ref separator, true);
                    // An empty width skips all width and move handling, and the check further down
                    // then ends the loop.
                    if(widthText != "") {
                        try {
                            // A non-numeric width empties widthText, which marks the triple as
                            // malformed for the checks below.
                            colWidth = Convert.ToInt32(widthText, 10);
                        } catch {
                            widthText = "";
                        }
                        // This width goes to the column currently at position i, before the named
                        // column is moved there; the online state column never receives a stored
                        // width.
                        if(widthText != "" && gridData.Cols[i].Name != Columns.ONLINESTATE.ToString()) {
                            gridData.Cols[i].Width = colWidth;
                        }
                    }
                    // An unknown column name also empties widthText, so the triple counts as
                    // malformed and the loop stops.
                    if(widthText != "") {
                        if(gridData.Cols.IndexOf(colname) >= 0) {
                            col = gridData.Cols[colname];
                        } else {
                            widthText = "";
                        }
                    }
                    // Only 1 and 0 are valid; any other text empties the value and stops the loop.
                    if(colVisibleValueAsString == "1") {
                        colVisible = true;
                    } else if(colVisibleValueAsString == "0") {
                        colVisible = false;
                    } else {
                        colVisibleValueAsString = "";
                    }
                    // After col.Move(i) the column at position i is col itself, so the width check
                    // on the next line tests col's own name and again keeps the online state
                    // column's width.
                    if(widthText != "" && col != null && colVisibleValueAsString != "") {
                        //Move col
                        col.Move(i);
                        //Columnwidth for onlinestate grid is not to be restored
                        col.Width = (gridData.Cols[i].Name != Columns.ONLINESTATE.ToString()) ? colWidth : col.Width;
                        col.Visible = colVisible;
                    } else {
                        // A malformed triple leaves this and all later columns as they are.
                        break;
                    }
                    i++;
                    // More triples than columns are ignored.
                    if(i >= gridData.Cols.Count) {
                        break;
                    }
                }
            } catch(Exception e) {
                string errorMsg = string.Format("Error occured in LoadGridLayout of '{0}'", this.GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, errorMsg + Environment.NewLine + e.ToString());
            }
        }



        /// <summary>
        /// Mirrors the SELECTED checkbox of a tree row into its node's Selected property; other
        /// columns, rows without a node and other check states are ignored.
        /// </summary>
        private void fgTree_CellChanged(object sender, RowColEventArgs e) {
            int row = e.Row;
            int col = e.Col;
            if(col != (int)Columns.SELECTED) {
                return;
            }
            Row r = this.fgTree.Rows[row];
            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
            if(n != null) {
                // Both None and Unchecked count as not selected.
                CheckEnum status = this.fgTree.GetCellCheck(row, col);
                switch(status) {
                    case CheckEnum.Checked:
                        n.Selected = true;
                        break;
                    case CheckEnum.None:
                    case CheckEnum.Unchecked:
                        n.Selected = false;
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Every change in the protocol grid rebuilds the selected protocol list; tree nodes are
        /// selected by protocol only when the change came from the user rather than from
        /// ReselectProtocol.
        /// </summary>
        private void fgProtocols_CellChanged(object sender, RowColEventArgs e) {
            this.mManager.SelectedProtocols = this.GetSelectedProtocols();
            if(!this.OnGoingReselection) {
                this.mManager.SelectByProtocol(this.mManager.SelectedProtocols, this.mRootNode);
            }
        }

        /// <summary>
        /// Sets Selected on the node behind each row; the checkbox cells themselves are not written
        /// here.
        /// </summary>
        private void bSelectAll_Click(object sender, System.EventArgs e) {
            foreach(Row r in this.fgTree.Rows) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node node;
                node = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(node != null) {
                    node.Selected = true;
                }
            }
        }

        /// <summary>
        /// Clears Selected on the node behind each row without writing the checkbox cells.
        /// </summary>
        private void bSelectNone_Click(object sender, System.EventArgs e) {
            foreach(Row r in this.fgTree.Rows) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node node;
                node = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(node != null) {
                    node.Selected = false;
                }
            }
        }

        /// <summary>
        /// Returns the row from the flexgrid which has userdata o.
        /// </summary>
        /// <param name="fg"></param>
        /// <param name="o"></param>
        /// <returns>Row r which has userdata o. r=null if no rows could be found (or an exception was raised)</returns>
        private Row GetRowForUserData(C1FlexGrid fg, object o) {
            // Comparison is by reference, and the first matching row wins; an exception during the
            // loop is logged and null returned.
            Row r = null;
            try {
                foreach(Row row in fg.Rows) {
                    if(row.UserData == o) {
                        r = row;
                        break;
                    }
                }
            } catch(Exception e) {
                (this.mAddinBase.PWBO as IPACTwareErrorHandler).Add(this.mAddinBase, e.ToString());
            }
            return r;
        }

        /// <summary>
        /// Signature used to re-post ReselectProtocol to the UI thread.
        /// </summary>
        private delegate void ReselectProtocolGuiInvoker(IPACTwareProtocol p);

        /// <summary>
        /// Called by the Manager to tick a protocol in fgProtocols; re-posted with BeginInvoke when
        /// it arrives from another thread.
        /// </summary>
        private void ReselectProtocol(IPACTwareProtocol prot) {
            if(this.InvokeRequired) {
                ReselectProtocolGuiInvoker d = new ReselectProtocolGuiInvoker(this.ReselectProtocol);
                this.BeginInvoke(d, prot);
            } else {
                // Set around the cell write so the CellChanged that follows does not start
                // SelectByProtocol again.
                this.OnGoingReselection = true;
                // The protocol has to have a row in fgProtocols, since the result is indexed
                // without a null check.
                Row r = this.GetRowForUserData(this.fgProtocols, prot);
                r[(int)Columns.SELECTED] = true;
                this.OnGoingReselection = false;
            }
        }

        /// <summary>
        /// Collects the protocol objects of all ticked rows in row order; the header row is visited
        /// too but is not expected to be ticked.
        /// </summary>
        private ArrayList GetSelectedProtocols() {
            ArrayList al = new ArrayList();
            IPACTwareProtocol p;
            foreach(Row r in this.fgProtocols.Rows) {
                CheckEnum status = this.fgProtocols.GetCellCheck(r.Index, (int)Columns.SELECTED);
                if(status == CheckEnum.Checked) {
                    p = r.UserData as IPACTwareProtocol;
                    al.Add(p);
                }
            }
            return al;
        }

        /// <summary>
        /// Returns true as soon as one row other than the title bar has a ticked SELECTED cell; an
        /// empty tree gives false.
        /// </summary>
        private bool NodesSelected() {
            bool selected = false;
            CheckEnum status;
            foreach(Row r in this.fgTree.Rows) {
                if(r.Index != TITLE_BAR_ROW_INDEX) {
                    status = this.fgTree.GetCellCheck(r.Index, (int)Columns.SELECTED);
                    switch(status) {
                        case CheckEnum.Checked:
                            selected = true;
                            break;
                        case CheckEnum.None:
                        case CheckEnum.Unchecked:
                        default:
                            break;
                    }
                    if(selected) {
                        break;
                    }
                }
            }
            return selected;
        }

        /// <summary>
        /// Public entry for the host to re-apply translated texts.
        /// </summary>
        public void UpdateLanguage() {
            this.SetLanguage();
        }

        /// <summary>
        /// Every text is fetched from the language object with section MainForm, an item key and an
        /// English default; the status strip labels are re-rendered with the current statistics so
        /// a language switch does not wait for the next cycle.
        /// </summary>
        private void SetLanguage() {
            string section = "MainForm";
            string item = "";
            string def = "";
            // The window caption is set only when the host passed a window as event sink.
            if(mPactwareWindow != null) {
                item = "mainFormTitle";
                def = "Device State Manager";
                mPactwareWindow.Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);
            }

            item = "bReadDeviceState";
            def = "Read device state(s) from device(s)";
            this.bReadDeviceState.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "bReadDeviceStateCyclical";
            def = "Read device state(s) from device(s) cyclical";
            this.bReadDeviceStateCyclical.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "bCloseShowStateView";
            def = "Show state view";
            this.bCloseShowStateView.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "NameColumn";
            def = "Name";
            this.fgTree.Cols[Columns.NAME.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "AddressColumn";
            def = "Address";
            this.fgTree.Cols[Columns.ADDRESS.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "OnlineStateColumn";
            def = "Online state";
            // The online state column keeps its icon header, so only the name for the column menu
            // is stored.
            mOnlineStateColumnName = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "StatusColumn";
            def = "Status";
            this.fgTree.Cols[Columns.STATUS.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "TimestampColumn";
            def = "Timestamp";
            this.fgTree.Cols[Columns.TIMESTAMP.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "ProtocolNameColumn";
            def = "Name";
            this.fgProtocols.Cols[Columns.NAME.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "DeviceTypeColumn";
            def = "Device type (DTM)";
            this.fgTree.Cols[Columns.DEVICETYPE.ToString()].Caption = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "groupBoxTreeDisplay";
            def = "Structure";
            this.groupBoxTreeDisplay.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "groupBoxProtocols";
            def = "Protocol selection";
            this.groupBoxProtocols.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "groupBoxSummary";
            def = "Device state summary";
            this.groupBoxSummary.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "gbAction";
            def = "Action";
            this.gbAction.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "gbSelection";
            def = "Selection";
            this.gbSelection.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "bSelectAll";
            def = "all";
            this.bSelectAll.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "bSelectNone";
            def = "none";
            this.bSelectNone.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "numericUpDownToolTip";
            def = "Cycle time in seconds";
            this.mToolTip.SetToolTip(this.numericUpDown, this.mAddinBase.MainLanguage.GetString(section, item, def));

            item = "cycleCount";
            def = "Count of completed cycles:";
            this.mCycleCountText = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelCylceCount.Text = this.mCycleCountText + " " + this.mCycleCount;
            item = "cycleTimeRequired";
            def = "Last cycle time: {0} s";
            this.mCycleTimeReallyRequiredText = this.mAddinBase.MainLanguage.GetString(section, item, def);
            // Cycle times are formatted with one decimal in the culture of the selected language.
            this.toolStripStatusLabelLastCycleTime.Text = string.Format(this.mCycleTimeReallyRequiredText, this.mCycleTimeRequired.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));

            item = "cycleTimeMin";
            def = "Shortest cycle time: {0} s";
            this.mCycleTimeMinText = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelMinCycleTime.Text = string.Format(this.mCycleTimeMinText, this.mCycleTimeRequiredMin.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));


            item = "cycleTimeMax";
            def = "Longest cycle time: {0} s";
            this.mCycleTimeMaxText = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelMaxCycleTime.Text = string.Format(this.mCycleTimeMaxText, this.mCycleTimeRequiredMax.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));

            item = "cycleTimeMaxTooltip";
            def = "The longest time a cycle consumed";
            this.mCycleTimeMaxTooltip = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelMaxCycleTime.ToolTipText = this.mCycleTimeMaxTooltip;

            item = "cycleTimeMinTooltip";
            def = "The shortest time a cycle consumed";
            this.mCycleTimeMinTooltip = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelMinCycleTime.ToolTipText = this.mCycleTimeMinTooltip;

            item = "cycleTimeRequiredTooltip";
            def = "The time the last cycle consumed";
            this.mCycleTimeReallyRequiredTooltip = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelLastCycleTime.ToolTipText = this.mCycleTimeReallyRequiredTooltip;

            item = "cycleCountTooltip";
            def = "Total number of completed cycles";
            this.mCycleCountTooltip = this.mAddinBase.MainLanguage.GetString(section, item, def);
            this.toolStripStatusLabelCylceCount.ToolTipText = this.mCycleCountTooltip;
        }

        /// <summary>
        /// Walks the Manager's tree depth first and appends a row for each device node, so grid
        /// rows follow tree order. For root, device D1, group G under D1 and device D2 under G, D1
        /// gets level 0 and D2 level 1, while root and G get no row.
        /// </summary>
        private void ShowTree(Traversable t, int rownr, int level) {
            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = t as PWDiagnosisDeviceStateManager.BusinessObjects.Node;

            // Only the first call passes the dummy row index; recursive calls pass the current row
            // count, which never equals it.
            if(rownr == DUMMY_ROOT_NODE_ROW_INDEX) {
                // Zero-height row at DUMMY_ROOT_NODE_ROW_INDEX; Sort also starts at this row when
                // it sorts the children of nodes.
                Node dummyRowNode = this.fgTree.Rows.InsertNode(rownr, -1);
                dummyRowNode.Row.Height = 0;
            }

            // Only device (ID_DEVICE) entries get a row of their own. Children of other entries are added at
            // the same level, so non-node layers flatten into their parent's level.
            if(n != null && 
               n.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE) {
                // Appended at the end of the grid, so the rownr parameter only matters for the
                // dummy row.
                Node rowNode = this.InsertNode(t, this.fgTree.Rows.Count, level);
                this.FillColumns(rowNode.Row, t);
            }
            // A node with a null or empty child array ends the recursion.
            if(t.Childs != null && t.Childs.Length > 0) {
                for(int i = 0; i < t.Childs.Length; i++) {
                    // Only below a device row does the level grow; children of non-device nodes
                    // stay at the level passed in.
                    if(n != null && 
                       n.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE) {
                        this.ShowTree(t.Childs[i], this.fgTree.Rows.Count, level + 1);
                    } else {
                        this.ShowTree(t.Childs[i], this.fgTree.Rows.Count, level);
                    }
                }
            }
        }

        /// <summary>
        /// Inserts the tree row and sets its height and UserData before UpdateDsmNodeRowStyle runs,
        /// because that method finds the row by searching UserData for the project node.
        /// </summary>
        private Node InsertNode(Traversable t, int rownr, int level) {
            modDebug.TraceIn();
            Node rowNode = this.fgTree.Rows.InsertNode(rownr, level);
            rowNode.Row.Height = 18;
            rowNode.Row.UserData = t;

            rowNode.Row.Style = this.fgTree.Styles[CSTYLE_NORMAL];

            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = t as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
            if(n != null) {
                UpdateDsmNodeRowStyle(n.ProjectNode);
                // Registers this form as event sink so tag name and address changes of the project
                // node update the row.
                RegisterToProjectNodeEvent(n);
                // Records the row index so a scan started before any sort uses grid order.
                n.SortIndex = rowNode.Row.Index;
            }
            modDebug.TraceOut();
            return rowNode;
        }

        /// <summary>
        /// Nodes that also implement IPACTwareProjectNode3 are registered for the extended events
        /// too, which deliver the address and tag name changes.
        /// </summary>
        private void RegisterToProjectNodeEvent(PWDiagnosisDeviceStateManager.BusinessObjects.Node node) {
            node.ProjectNode.AddEventSink(this);
            if(node.ProjectNode is IPACTwareProjectNode3) {
                (node.ProjectNode as IPACTwareProjectNode3).AddEventSink3(this);
            }
        }

        /// <summary>
        /// Writes all cells of a node row from its node: checkbox, name, address with its sort key,
        /// row style and device type; status and timestamp only for device DTM nodes. Exceptions
        /// are logged with the node and not rethrown.
        /// </summary>
        private void FillColumns(Row r, Traversable t) {
            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = t as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
            try {
                modDebug.TraceIn();
                if(n != null) {
                    this.SetCheckbox(r, n.Selected);
                    this.SetName(r, n.Name);
                    this.SetAddress(r, n.Address);
                    this.UpdateDsmNodeRowStyle(n.ProjectNode);
                    if(n.IsNodeDeviceDTM) {
                        this.SetDiagnosisScanState(r, n.DiagnosisStateIcon, n.DiagnosisState);
                        this.SetDiagnosisTimeStamp(r, n.DiagnosisTimeStap);
                    }
                    this.SetDeviceType(r, n.DeviceType);
                    // The node icon is scaled to 16 by 16 pixels for the tree column.
                    if(n.NodeIcon != null) {
                        r.Node.Image = new Bitmap(n.NodeIcon.ToBitmap(), 16, 16);
                    }
                }
                modDebug.TraceOut();
            } catch(Exception e) {
                GlobalVariables.PWErrorHandler.Add(n, "PWDiagnosisDeviceStateManager MainForm.FillColumns() threw an exception: " + Environment.NewLine + e.ToString());
            }
        }

        private void SetDeviceType(Row r, string device) {
            r[Columns.DEVICETYPE.ToString()] = device;
        }

        /// <summary>
        /// DateTime.MinValue means no scan result yet and leaves the cell empty.
        /// </summary>
        private void SetDiagnosisTimeStamp(Row r, DateTime timeStamp) {
            if(timeStamp != DateTime.MinValue) {
                r[Columns.TIMESTAMP.ToString()] = timeStamp;
            } else {
                r[Columns.TIMESTAMP.ToString()] = null;
            }
        }

        /// <summary>
        /// Signature used to re-post RefreshRow to the UI thread.
        /// </summary>
        private delegate void RefreshRowGuiInvoker(PWDiagnosisDeviceStateManager.BusinessObjects.Node n, bool isCalledByDiagnosisUpdateEvent);

        /// <summary>
        /// Called by the Manager when a node changed; after re-posting to the UI thread it rewrites
        /// the node's row and recomputes the summary. A node without a row makes FillColumns
        /// receive null, and the exception lands in the catch block, which logs it.
        /// </summary>
        private void RefreshRow(PWDiagnosisDeviceStateManager.BusinessObjects.Node n, bool isCalledByDiagnosisUpdateEvent) {
            Row r;
            string msg;
            try {
                // A refresh arriving after the control was disposed is dropped.
                if(!this.IsDisposed) {
                    if(this.InvokeRequired) {
                        RefreshRowGuiInvoker d = new RefreshRowGuiInvoker(this.RefreshRow);
                        this.BeginInvoke(d, n, isCalledByDiagnosisUpdateEvent);
                    } else {
                        r = this.GetRowForUserData(this.fgTree, n);
                        this.FillColumns(r, r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node);
                        this.UpdateDeviceStateSummary();
                    }
                }
            } catch(Exception e) {
                msg = string.Format("Error occurred while trying to display updated diagnosis state for DTM '{0}'.", n.ProjectNode.Caption);
                (GlobalVariables.PWErrorHandler as IPACTwareLog3).Add(this.mAddinBase, null, PACTwareEnumLogTyp.ID_LOG_ERROR, msg + Environment.NewLine + e.ToString());
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, msg);
            }
        }

        /// <summary>
        /// Moves the scan highlight to the given node under the shared lock: all highlights are
        /// cleared first, so at most one row shows the scan style. A node without a row makes the
        /// dereference below throw.
        /// </summary>
        private void HighLightCurrentlyScannedNode(PWDiagnosisDeviceStateManager.BusinessObjects.Node nodeToHighLight) {
            lock(this.mProtectUpdateOfConnectState) {
                modDebug.TraceIn();
                this.RemoveScanHighLightFromRows(false);
                if(nodeToHighLight != null) {
                    Row r = this.GetRowByProjectNode(nodeToHighLight.ProjectNode);
                    r.Node.EnsureVisible();
                    // When the scanned node is the last clicked one, its row is deselected so it
                    // shows the scan style instead of the selection colours.
                    if(this.mLastClickedNode != null &&
                       this.mLastClickedNode == nodeToHighLight) {
                        r.Selected = false;
                    }
                    nodeToHighLight.IsCurrentlyScanned = true;
                    this.UpdateDsmNodeRowStyle(nodeToHighLight.ProjectNode);
                }
                modDebug.TraceOut();
            }
        }

        /// <summary>
        /// Re-applies the row style from the node's current state; the scan style goes away only if
        /// IsCurrentlyScanned was already cleared.
        /// </summary>
        private void RemoveScanHighLightFromRow(PWDiagnosisDeviceStateManager.BusinessObjects.Node node) {
            if(node != null) {
                this.UpdateDsmNodeRowStyle(node.ProjectNode);
            }
        }

        /// <summary>
        /// Finds a node with the highest diagnosis state priority and shows its state text and
        /// icon. The search starts from the first device row, and a later row replaces the
        /// candidate only when its priority beats both the outer row and the candidate. For
        /// priorities 1, 3, 2 the candidate becomes the second row and stays there; on ties the
        /// earliest row wins.
        /// </summary>
        private void UpdateDeviceStateSummary() {
            PWDiagnosisDeviceStateManager.BusinessObjects.Node node = null;
            if(this.fgTree.Rows.Count > FIRST_NODE_ROW_INDEX && this.fgTree.Rows[FIRST_NODE_ROW_INDEX] != null) {
                node = this.fgTree.Rows[FIRST_NODE_ROW_INDEX].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(node != null) {
                    for(int i = FIRST_NODE_ROW_INDEX; i < this.fgTree.Rows.Count; i++) {
                        Row tblRow = this.fgTree.Rows[i];
                        PWDiagnosisDeviceStateManager.BusinessObjects.Node outerDsmNode = tblRow.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                        if(outerDsmNode != null) {
                            for(int j = i + 1; j < this.fgTree.Rows.Count; j++) {
                                Row r = this.fgTree.Rows[j];
                                PWDiagnosisDeviceStateManager.BusinessObjects.Node n = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                                if(n != null &&
                                   PWDiagnosisDeviceStateManager.BusinessObjects.Manager.GetDiagnosisStatePriority(n.DiagnosisState) > outerDsmNode.DiagnosisStatePriority &&
                                   n.DiagnosisStatePriority > PWDiagnosisDeviceStateManager.BusinessObjects.Manager.GetDiagnosisStatePriority(node.DiagnosisState)) {
                                    node = n;
                                }
                            }
                        }
                    }
                }
            }
            // With no device rows the label and picture keep their previous content.
            if(node != null) {
                string stateText = node.DiagnosisStateText;
                string section = "MainForm";
                string item = "labelSummary";
                string def = String.Format("One or more devices are in state '{0}'", node.DiagnosisStateText);
                // The translated text may contain {0}, which receives the state text; the English
                // default already contains it.
                this.labelSummary.Text = String.Format(this.mAddinBase.MainLanguage.GetString(section, item, def), stateText);
                this.pictureBoxSummary.Image = node.DiagnosisStateIcon.ToBitmap();
                // The label width may have changed with the new text, so the icon is placed again.
                this.AdjustSummaryPictureBoxPosition();
            }
        }

        /// <summary>
        /// True only for the FAILURE state; every other state, unknown ones included, gives false.
        /// </summary>
        private bool CheckFailureAvailable(PWDiagnosisDeviceStateManager.BusinessObjects.Node node) {
            bool failureAvailable;
            failureAvailable = false;
            if(node.DiagnosisState == PACTwareEnumProjectNodeDiagnosisState.FAILURE) {
                failureAvailable = true;
            }
            return failureAvailable;
        }

        private void SetCheckbox(Row r, bool check) {
            r[Columns.SELECTED.ToString()] = check;
        }

        private void SetName(Row r, string name) {
            if(name != null) {
                r[Columns.NAME.ToString()] = name;
            }
        }

        /// <summary>
        /// Besides the visible address, stores an integer sort key: "12" gives 12, while "A5", a
        /// negative number, null, an empty string or a digit string too large for an int such as
        /// "99999999999" all give -1.
        /// </summary>
        private void SetAddress(Row r, string address) {
            r[Columns.ADDRESS.ToString()] = address;
            if(address != null && address != "") {
                // Only plain digit strings are parsed, so signs and spaces fall to the -1 branch
                // without an exception.
                if(Regex.IsMatch(address, @"^[0-9]+$")) {
                    try {
                        r[Columns.ADDRESS_SORT.ToString()] = Convert.ToInt32(address);
                        return;
                    } catch(ArgumentException) {
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    } catch(FormatException) {
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    } catch(OverflowException) {
                        // After any caught conversion error execution falls through to the final
                        // -1 assignment.
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    }
                } else {
                    r[Columns.ADDRESS_SORT.ToString()] = -1;
                    return;
                }
            }
            r[Columns.ADDRESS_SORT.ToString()] = -1;
        }

        private void SetProtocol(Row r, string prot) {
        }

        /// <summary>
        /// Maps the online state to its image in the online state column; any other state leaves
        /// the cell as it is.
        /// </summary>
        private void SetOnlineState(Row r, PACTwareEnumNodeOnlineState onlineState) {
            switch(onlineState) {
                case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE:
                    this.fgTree.SetCellImage(r.Index, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, this.mImageList.Images[mStateConnectedOffline]);
                    break;
                case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE:
                    this.fgTree.SetCellImage(r.Index, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, this.mImageList.Images[mStateConnectedOnline]);
                    break;
                case PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION:
                    this.fgTree.SetCellImage(r.Index, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, this.mImageList.Images[mStateNoConnection]);
                    break;
                case PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN:
                    this.fgTree.SetCellImage(r.Index, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, this.mImageList.Images[mStateUnknown]);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// The icon is drawn in STATUS while the enum value goes to STATUS_SORT, which Sort uses
        /// instead of the icon column.
        /// </summary>
        private void SetDiagnosisScanState(Row r, Icon diagnosisStateIcon, PACTwareEnumProjectNodeDiagnosisState diagnosisState) {
            if(diagnosisStateIcon != null) {
                this.fgTree.SetCellImage(r.Index, this.fgTree.Cols[Columns.STATUS.ToString()].Index, diagnosisStateIcon.ToBitmap());
            }
            this.fgTree[r.Index, this.fgTree.Cols[Columns.STATUS_SORT.ToString()].Index] = (int)diagnosisState;
        }

        /// <summary>
        /// Toggles a one-shot scan: when idle it starts an update for the selected device nodes in
        /// grid order, otherwise it cancels the running one. Any exception is logged and the update
        /// cancelled.
        /// </summary>
        private void bReadDeviceState_Click(object sender, System.EventArgs e) {
            try {
                if(!this.mIsOneShotScanActive) {
                    // Row indices are stored in the nodes first, so the list below is taken after
                    // the grid's current order has been recorded.
                    this.UpdateSortIndex();
                    this.mNodesToScanSorted = this.mManager.CurrentlySelectedDeviceNodesSorted;
                    IPACTwareProjectNode[] nodes = this.GetCurrentlySelectedDeviceNodes(this.mNodesToScanSorted);
                    if(nodes != null &&
                       nodes.Length > 0) {
                        // Controls are disabled and the button switched to its stop text before
                        // the start call, so the UI already shows a running scan.
                        this.mIsOneShotScanActive = true;
                        this.EnableDisableControlsForOneShotScan(false);
                        this.SetOneShotButtonText(true);
                        // false selects a single pass; the pause argument is then 0.
                        bool diagnosisUpdateStarted = (this.mAddinBase.PWBO as IPACTwareDiagnosis).StartDiagnosisUpdate(nodes, false, 0);
                        // When the host refuses to start, every change made above is rolled back.
                        if(!diagnosisUpdateStarted) {
                            this.EnableDisableControlsForOneShotScan(true);
                            this.mIsOneShotScanActive = false;
                            this.SetOneShotButtonText(this.mIsOneShotScanActive);
                            RemoveScanHighLightFromRows(true);
                        }
                    } else {
                        // With no selected device the user is told and nothing starts.
                        this.ShowMessageNoNodeSelected();
                    }
                } else {
                    (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
                }
            } catch(Exception ex) {
                GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, ex.ToString());
                (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
            }
        }

        /// <summary>
        /// Switches the one-shot button between its stop and start texts in the current language.
        /// </summary>
        private void SetOneShotButtonText(bool isOneShotScanActive) {

            string section = "MainForm";
            string item = null;
            string def = null;

            if(isOneShotScanActive) {
                item = "bReadDeviceStateStop";
                def = "Stop reading device state(s)";
            } else {
                item = "bReadDeviceState";
                def = "Read device state(s) from device(s)";
            }
            this.bReadDeviceState.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);
        }

        /// <summary>
        /// Shows a localized information box telling the user a previous scan is still running.
        /// </summary>
        private void ShowMessagePreviousScanStillActive() {
            string section = "MainForm";
            string item = "MessageBoxTextPreviousUpdateStillActive";
            string def = "Previous diagnosis scan is still active.\n\nPlease try again later.";
            string msg = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "MessageBoxTitlePreviousUpdateStillActive";
            def = "Diagnosis scan still acitve";
            string title = this.mAddinBase.MainLanguage.GetString(section, item, def);

            MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Converts the Manager's node list to the host's project nodes in the same order; an
        /// element that is not a Node makes the foreach cast throw InvalidCastException.
        /// </summary>
        private IPACTwareProjectNode[] GetCurrentlySelectedDeviceNodes(List<PWDiagnosisDeviceStateManager.BusinessObjects.Traversable> currentlySelectedDeviceNodesSorted) {
            ArrayList alNodes = new ArrayList();
            foreach(PWDiagnosisDeviceStateManager.BusinessObjects.Node n in currentlySelectedDeviceNodesSorted) {
                alNodes.Add(n.ProjectNode);
            }
            return (IPACTwareProjectNode[])alNodes.ToArray(typeof(IPACTwareProjectNode));
        }

        /// <summary>
        /// Toggles a cyclic scan like bReadDeviceState_Click, but also resets the cycle statistics
        /// and their labels to 0.0 before starting.
        /// </summary>
        private void bReadDeviceStateCyclical_Click(object sender, System.EventArgs e) {
            try {
                if(!this.mIsCyclicalScanActive) {
                    this.UpdateSortIndex();
                    this.mNodesToScanSorted = this.mManager.CurrentlySelectedDeviceNodesSorted;
                    IPACTwareProjectNode[] nodes = this.GetCurrentlySelectedDeviceNodes(this.mNodesToScanSorted);
                    if(nodes != null &&
                       nodes.Length > 0) {
                        this.mIsCyclicalScanActive = true;
                        this.mCycleCount = 0;
                        this.mCycleTimeRequired = 0;
                        this.mCycleTimeRequiredMin = 0;
                        this.mCycleTimeRequiredMax = 0;
                        // Makes the first finished cycle set the minimum, since the minimum was
                        // just reset to 0.
                        this.mIsFirstCycle = true;
                        this.toolStripStatusLabelLastCycleTime.Text = string.Format(this.mCycleTimeReallyRequiredText, this.mCycleTimeRequired.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));
                        this.toolStripStatusLabelCylceCount.Text = mCycleCountText + " " + mCycleCount;
                        this.toolStripStatusLabelMinCycleTime.Text = string.Format(this.mCycleTimeMinText, this.mCycleTimeRequiredMin.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));
                        this.toolStripStatusLabelMaxCycleTime.Text = string.Format(this.mCycleTimeMaxText, this.mCycleTimeRequiredMax.ToString("F1", new CultureInfo(mAddinBase.MainLanguage.SelectedLCID).NumberFormat));

                        this.EnableDisableControlsForCyclicScan(false);
                        this.SetReadCyclicalButtonText(mIsCyclicalScanActive);
                        // Seconds from the up-down box become milliseconds: 10 gives 10000, and
                        // the maximum of 99999 gives 99999000, which fits in an int.
                        int pauseInMs = Convert.ToInt32(this.numericUpDown.Value) * 1000;
                        // true selects repeated cycles with the given pause between them.
                        bool diagnosisUpdateStarted = (this.mAddinBase.PWBO as IPACTwareDiagnosis).StartDiagnosisUpdate(nodes, true, pauseInMs);
                        if(!diagnosisUpdateStarted) {
                            this.EnableDisableControlsForCyclicScan(true);
                            this.mIsCyclicalScanActive = false;
                            this.SetReadCyclicalButtonText(this.mIsCyclicalScanActive);
                            RemoveScanHighLightFromRows(true);
                        }
                    } else {
                        this.ShowMessageNoNodeSelected();
                    }
                } else {
                    (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
                }
            } catch(Exception ex) {
                GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, ex.ToString());
                (this.mAddinBase.PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
            }
        }

        /// <summary>
        /// Clears IsCurrentlyScanned on every node of the Manager's tree, then re-styles every node
        /// row; GetRowByProjectNode searches all rows per call, so the work grows with the square
        /// of the row count. With true the last clicked row is selected again.
        /// </summary>
        private void RemoveScanHighLightFromRows(bool doSelectLastClickedNode) {
            lock(this.mProtectUpdateOfConnectState) {
                modDebug.TraceIn();
                this.mManager.SetAllNodesIsCurrentlyScannedPropertyToFalse(this.mManager.RootNode);
                foreach(Row tblRow in this.fgTree.Rows) {
                    PWDiagnosisDeviceStateManager.BusinessObjects.Node node = tblRow.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                    if(node != null) {
                        this.UpdateDsmNodeRowStyle(node.ProjectNode);
                    }
                }
                if(doSelectLastClickedNode) {
                    this.SelectLastClickedNode();
                }
                modDebug.TraceOut();
            }
        }

        /// <summary>
        /// Selects the last clicked node's row again and scrolls it into view; nothing happens if
        /// that node has no row any more.
        /// </summary>
        private void SelectLastClickedNode() {
            if(this.mLastClickedNode != null) {
                Row r = this.GetRowByProjectNode(this.mLastClickedNode.ProjectNode);
                if(r != null) {
                    r.Node.EnsureVisible();
                    r.Node.Select();
                }
            }
        }

        /// <summary>
        /// Applies the scan style directly to the row of the given project node and scrolls it into
        /// view.
        /// </summary>
        private void HighLightFirstScannedNode(IPACTwareProjectNode node) {
            Row r = this.GetRowByProjectNode(node);
            r.Node.EnsureVisible();
            r.Style = this.fgTree.Styles[CSTYLE_SCAN_HIGHLIGHT];
            if((object)this.mLastClickedNode == (object)node) {
                r.Selected = false;
            }
        }

        /// <summary>
        /// Switches the cyclic button between its stop and start texts in the current language.
        /// </summary>
        private void SetReadCyclicalButtonText(bool isCyclicalScanActive) {

            string section = "MainForm";
            string item = null;
            string def = null;

            if(isCyclicalScanActive) {
                item = "bReadDeviceStateCyclicalStop";
                def = "Stop cylical reading device state(s)";
            } else {
                item = "bReadDeviceStateCyclical";
                def = "Read device state(s) from device(s) cyclical";
            }
            this.bReadDeviceStateCyclical.Text = this.mAddinBase.MainLanguage.GetString(section, item, def);
        }

        /// <summary>
        /// Shown when a read button is pressed with no device selected.
        /// </summary>
        private void ShowMessageNoNodeSelected() {
            string section = "MainForm";
            string item = "MessageBoxTextNoDeviceSelected";
            string def = "No device selected. Please select at least one device!";
            string msg = this.mAddinBase.MainLanguage.GetString(section, item, def);

            item = "MessageBoxTitleNoDeviceSelected";
            def = "Error";
            string title = this.mAddinBase.MainLanguage.GetString(section, item, def);

            MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// A cyclic scan disables the one-shot button and the shared controls but keeps its own
        /// button enabled as a stop button.
        /// </summary>
        private void EnableDisableControlsForCyclicScan(bool enabled) {
            this.EnableDisableControlsForDiagnosisScan(enabled);
            this.bReadDeviceState.Enabled = enabled;
        }

        /// <summary>
        /// Controls locked during any scan: the protocol grid, editing of the tree checkboxes, the
        /// selection buttons and the cycle time.
        /// </summary>
        private void EnableDisableControlsForDiagnosisScan(bool enabled) {
            this.fgProtocols.Enabled = enabled;
            this.fgTree.Cols[Columns.SELECTED.ToString()].AllowEditing = enabled;
            this.gbSelection.Enabled = enabled;
            this.numericUpDown.Enabled = enabled;
        }

        /// <summary>
        /// A one-shot scan disables the cyclic button but keeps its own button enabled as a stop
        /// button.
        /// </summary>
        private void EnableDisableControlsForOneShotScan(bool enabled) {
            this.EnableDisableControlsForDiagnosisScan(enabled);
            this.bReadDeviceStateCyclical.Enabled = enabled;
        }

        /// <summary>
        /// The add-in is looked up again on each click, so one loaded after this window opened is
        /// found; when it is missing a localized message is shown and no window is opened.
        /// </summary>
        private void bCloseShowStateView_Click(object sender, System.EventArgs e) {
            this.mStateViewAddin = (this.mAddinBase.PwuiKernel as IPACTwareAddinCollection).Item("{C8AC2041-0BCB-4268-84CE-E226F7734521}");
            if(this.mStateViewAddin == null) {
                string message = mAddinBase.MainLanguage.GetString("MainForm", "DSVAddinNotLoaded", "The add-in \"Device state view\" is currently not loaded. Please use the Add-in manager to load this add-in!");
                string caption = mAddinBase.MainLanguage.GetString("MainForm", "DSVAddinNotLoadedTitle", "Add-in \"Device state view\" is not loaded");
                this.mAddinBase.PwuiKernel.ShowMessageBox(this, message, caption, PACTwareEnumMessageTypes.ID_MSG_INFORMATION);
            }
            if(this.mStateViewAddin != null &&
               this.mAddinBase != null &&
               this.mAddinBase.PwuiKernel != null) {
                // Asks the host to open the state view add-in's standard window, passing a fixed
                // type info string.
                this.mAddinBase.PwuiKernel.ShowWindow(this.mStateViewAddin, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, "###DiagnosisSTATEVIEWLOAD###");
            }
        }

        /// <summary>
        /// Sets a cell-dependent tooltip: the caption over the header, state text plus timestamp
        /// over STATUS, nothing over NAME and the project node caption over any other column.
        /// SetToolTip is called only when the text differs from the current one.
        /// </summary>
        private void fgTree_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e) {
            try {
                HitTestInfo hitTestInfo = this.fgTree.HitTest(new Point(e.X, e.Y));
                string toolTip;
                if(hitTestInfo.Row == TITLE_BAR_ROW_INDEX &&
                   hitTestInfo.Column > -1) { // Mouse in captions row
                    toolTip = this.fgTree.Cols[hitTestInfo.Column].Caption;
                } else if(hitTestInfo.Row > 0) { // Mouse in grid content
                    // A position left or right of all columns gives a column index of -1; the
                    // lookup then throws and the empty catch below swallows it.
                    string columnName = this.fgTree.Cols[hitTestInfo.Column].Name;
                    PWDiagnosisDeviceStateManager.BusinessObjects.Node dsmNode = this.fgTree.Rows[hitTestInfo.Row].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                    if(dsmNode != null) {
                        IPACTwareProjectNode projNode = dsmNode.ProjectNode;
                        if(columnName != Columns.NAME.ToString() && columnName != Columns.STATUS.ToString()) {
                            toolTip = projNode.Caption;
                        } else if(columnName == Columns.STATUS.ToString()) {
                            // A direct cast, so a project node without the diagnosis interface
                            // throws here and is handled by the empty catch.
                            IPACTwareProjectNodeDiagnosis projNodeDiagnosis = (IPACTwareProjectNodeDiagnosis)projNode;
                            if(projNodeDiagnosis != null) {
                                string state = projNodeDiagnosis.StateText;
                                string timeStamp = Convert.ToString(this.fgTree[hitTestInfo.Row, Columns.TIMESTAMP.ToString()]);
                                if(string.IsNullOrEmpty(timeStamp)) {
                                    toolTip = state;
                                } else {
                                    toolTip = state + " - " + timeStamp;
                                }
                            } else {
                                toolTip = "";
                            }
                        } else {
                            toolTip = "";
                        }
                    } else {
                        toolTip = "";
                    }
                } else {
                    toolTip = "";
                }
                if(this.mToolTip.GetToolTip(this.fgTree) != toolTip) {
                    this.mToolTip.SetToolTip(this.fgTree, toolTip);
                }
            } catch(Exception) {
                // in changing rows this helper may cause an error => we dont want to bother the users with it
            }
        }

        /// <summary>
        /// Right clicks open the column menu on the header or the host's device menu on a row; left
        /// clicks select the project node in the host. The clicked row is remembered for the
        /// double-click handler even when it is the header or outside the rows.
        /// </summary>
        private void fgTree_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e) {
            try {
                HitTestInfo hitTestInfo = this.fgTree.HitTest(new Point(e.X, e.Y));

                if(e.Button == MouseButtons.Right) {
                    if(hitTestInfo.Row == TITLE_BAR_ROW_INDEX) { //Right Mouse in captions row
                        this.ShowTitleBarContextMenu(e);
                    } else if(hitTestInfo.Row > 0) { // Right Mouse in grid content
                        this.ShowProjectNodeDeviceContextMenu(hitTestInfo);
                    }
                }

                if(e.Button == MouseButtons.Left) {
                    this.SelectProjectNode(hitTestInfo);
                }
                this.mLastClickedRowIndex = hitTestInfo.Row;
            } catch(Exception ex) {
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, ex.ToString());
            }
        }

        /// <summary>
        /// A click on a device row makes its project node the host's selected node and remembers
        /// the node; a click above the first device row clears the host's selection.
        /// </summary>
        private void SelectProjectNode(HitTestInfo hti) {
            if(hti.Row >= FIRST_NODE_ROW_INDEX) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node dsmNode = this.fgTree.Rows[hti.Row].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(dsmNode != null) {
                    this.mLastClickedNode = dsmNode;
                    this.mAddinBase.PWBO.SelectedProjectNode = dsmNode.ProjectNode;
                    // Uses the grid's current selected row, which the mouse-down has already set
                    // in ListBox selection mode.
                    this.fgTree.Rows[this.fgTree.RowSel].Node.Select();
                    this.fgTree.Rows[this.fgTree.RowSel].Node.EnsureVisible();
                }
            } else {
                this.mAddinBase.PWBO.SelectedProjectNode = null;
            }
        }

        /// <summary>
        /// Opens the host's device context menu only for rows carrying a node with a project node.
        /// </summary>
        private void ShowProjectNodeDeviceContextMenu(HitTestInfo hti) {
            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = this.fgTree.Rows[hti.Row].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;

            if(n != null &&
               this.mAddinBase != null &&
               this.mAddinBase.PwuiKernel != null &&
               n.ProjectNode != null) {
                this.mAddinBase.PwuiKernel.ShowDeviceMenu(n.ProjectNode);
            }
        }

        /// <summary>
        /// Builds a checkable menu with one entry per displayable column, checked when the column
        /// is visible; each entry's Tag holds the Columns value as int for mnHeaderColumn_Click.
        /// </summary>
        private void ShowTitleBarContextMenu(System.Windows.Forms.MouseEventArgs e) {
            ContextMenu mnu = new ContextMenu();
            MenuItem mn;
            string cap = "";
            foreach(Columns item in Enum.GetValues(typeof(Columns))) {
                switch(item) {
                    case Columns.SELECTED:
                    case Columns.STATUS_SORT:
                    case Columns.ONLINESTATE_SORT:
                    case Columns.ADDRESS_SORT:
                        continue;
                }
                // ONLINESTATE's header shows an icon rather than a caption, so the menu uses the
                // translated name kept in mOnlineStateColumnName.
                if(item == Columns.ONLINESTATE) {
                    cap = this.mOnlineStateColumnName;
                } else {
                    cap = this.fgTree.Cols[item.ToString()].Caption;
                }
                if(!String.IsNullOrEmpty(cap)) {
                    mn = new MenuItem(cap);
                    mn.Checked = this.fgTree.Cols[item.ToString()].Visible;
                    mn.Click += new EventHandler(mnHeaderColumn_Click);
                    // NAME is listed but disabled, so the tree column cannot be hidden.
                    mn.Enabled = (item == Columns.NAME) ? false : true;
                    mn.Tag = (int)item;
                    mnu.MenuItems.Add(mn);
                }
            }
            mnu.Show(this.fgTree, new Point(e.X, e.Y));
        }

        /// <summary>
        /// Toggles the visibility of the column stored in the menu item's Tag; exceptions are
        /// logged.
        /// </summary>
        private void mnHeaderColumn_Click(object sender, System.EventArgs e) {
            try {
                MenuItem mn = (MenuItem)(sender);
                Columns item = (Columns)(mn.Tag);
                this.fgTree.Cols[item.ToString()].Visible = !(this.fgTree.Cols[item.ToString()].Visible);
            } catch(Exception ex) {
                GlobalVariables.PWErrorHandler.Add(this.mAddinBase, ex.ToString());
            }
        }


        #endregion Events

        #region IPACTwareProjectNodeEvents3 Members

        /// <summary>
        /// These base-interface notifications are received but ignored.
        /// </summary>
        void IPACTwareProjectNodeEvents.OnCaption(IPACTwareDescriptor descriptor, string caption) { }

        void IPACTwareProjectNodeEvents.OnIcon(IPACTwareDescriptor descriptor, System.Drawing.Icon icon) { }

        void IPACTwareProjectNodeEvents.OnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state) { }

        void IPACTwareProjectNodeEvents.OnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state) { }

        void IPACTwareProjectNodeEvents.OnVisible(IPACTwareDescriptor descriptor, bool visible) { }

        /// <summary>
        /// An address change of a device project node updates the address cell and its sort key;
        /// other node types are ignored.
        /// </summary>
        void IPACTwareProjectNodeEvents3.OnAddress(IPACTwareDescriptor descriptor, string oldaddress, string newaddress) {
            IPACTwareProjectNode projectNode = descriptor as IPACTwareProjectNode;
            if(projectNode != null &&
               projectNode.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE) {
                this.UpdateProjectNodeAddress(projectNode, newaddress);
            }
        }

        void IPACTwareProjectNodeEvents3.OnDeviceChangeState(IPACTwareDescriptor descriptor, PACTwareEnumDeviceChangeState oldstate, PACTwareEnumDeviceChangeState newstate) { }

        void IPACTwareProjectNodeEvents3.OnProejctNodeState(IPACTwareDescriptor descriptor, PACTwareEnumProjectNodeState oldstate, PACTwareEnumProjectNodeState newstate) { }

        /// <summary>
        /// A tag name change of a device project node is shown as the row's new name.
        /// </summary>
        void IPACTwareProjectNodeEvents3.OnSetTagname(IPACTwareDescriptor descriptor, string oldtagname, string newtagname, bool success) {
            IPACTwareProjectNode projectNode = descriptor as IPACTwareProjectNode;
            if(projectNode != null &&
               projectNode.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE) {
                this.UpdateProjectNodeTagname(projectNode, newtagname);
            }
        }

        /// <summary>
        /// Changes for project nodes without a row are ignored.
        /// </summary>
        private void UpdateProjectNodeAddress(IPACTwareProjectNode projectNode, string address) {
            Row r = this.GetRowByProjectNode(projectNode);
            if(r != null) {
                this.SetAddress(r, address);
            }
        }

        /// <summary>
        /// Sets a node row's style, the online state cell's style and image, and the online sort
        /// key from the project node's online state and the node's scan flag. Connected offline
        /// gives bold row and the online-highlight cell; connected online gives bold row and cell;
        /// no connection and any other state give the normal style. Style names before and after
        /// are written to the debug log.
        /// </summary>
        private void UpdateDsmNodeRowStyle(IPACTwareProjectNode projnode) {
            lock(this.mProtectUpdateOfConnectState) {
                modDebug.TraceIn();
                // Index of the online state column, needed for both the cell range and the image.
                int i = this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index;
                // Search by reference through all rows; a missing row is logged as an error and
                // nothing is changed.
                Row r = this.GetRowByProjectNode(projnode);
                if(r != null) {
                    int rowIndex = r.Index;
                    // Cell range of the single online state cell in this row, whose style is set
                    // separately from the row style.
                    CellRange cr = this.fgTree.GetCellRange(rowIndex, i);

                    PWDiagnosisDeviceStateManager.BusinessObjects.Node node = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                    if(node != null) {
                        string text;
                        text = String.Format("Style of DSM node '{0}' before changing it is '{1}' (Details: bool IsCurrentlyScanned={2}; ProjectNode OnlineState={3})", projnode.Tagname, r.Style.Name, node.IsCurrentlyScanned, projnode.OnlineState);
                        GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, text);

                        switch(projnode.OnlineState) {
                            case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE:
                                // Only connected nodes show the scan highlight; a scanned node
                                // without connection keeps the normal style.
                                if(node.IsCurrentlyScanned) {
                                    r.Style = this.fgTree.Styles[CSTYLE_SCAN_HIGHLIGHT];
                                } else {
                                    r.Style = this.fgTree.Styles[CSTYLE_ONLINE];
                                }
                                cr.Style = this.fgTree.Styles[CSTYLE_ONLINEHIGHLIGHT];
                                this.fgTree.SetCellImage(rowIndex, i, this.mImageList.Images[mStateConnectedOffline]);
                                this.fgTree[rowIndex, Columns.ONLINESTATE_SORT.ToString()] = mStateConnectedOffline;
                                break;
                            case PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE:
                                if(node.IsCurrentlyScanned) {
                                    r.Style = this.fgTree.Styles[CSTYLE_SCAN_HIGHLIGHT];
                                } else {
                                    r.Style = this.fgTree.Styles[CSTYLE_ONLINE];
                                }
                                cr.Style = this.fgTree.Styles[CSTYLE_ONLINE];
                                this.fgTree.SetCellImage(rowIndex, i, this.mImageList.Images[mStateConnectedOnline]);
                                this.fgTree[rowIndex, Columns.ONLINESTATE_SORT.ToString()] = mStateConnectedOnline;
                                break;
                            case PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION:
                                r.Style = this.fgTree.Styles[CSTYLE_NORMAL];
                                cr.Style = this.fgTree.Styles[CSTYLE_NORMAL];
                                this.fgTree.SetCellImage(rowIndex, i, this.mImageList.Images[mStateNoConnection]);
                                this.fgTree[rowIndex, Columns.ONLINESTATE_SORT.ToString()] = mStateNoConnection;
                                break;
                            default:
                                r.Style = this.fgTree.Styles[CSTYLE_NORMAL];
                                cr.Style = this.fgTree.Styles[CSTYLE_NORMAL];
                                this.fgTree.SetCellImage(rowIndex, i, null);
                                // Unknown states get sort key 0, the same value as connected
                                // offline.
                                this.fgTree[rowIndex, Columns.ONLINESTATE_SORT.ToString()] = 0;
                                break;
                        }
                        // A single named style is removed and created again from the cell's
                        // current style on every call, then given centred image alignment and
                        // applied to the online state cell.
                        if(this.fgTree.Styles.Contains("CenterImageOfColumnOnlineState")) {
                            this.fgTree.Styles.Remove("CenterImageOfColumnOnlineState");
                        }
                        CellStyle tempStyle = this.fgTree.Styles.Add("CenterImageOfColumnOnlineState", cr.Style);
                        tempStyle.ImageAlign = ImageAlignEnum.CenterCenter;
                        cr.Style = tempStyle;
                        text = String.Format("Style of DSM node '{0}' after changing it is '{1}' (Details: bool IsCurrentlyScanned={2}; ProjectNode OnlineState={3})", projnode.Tagname, r.Style.Name, node.IsCurrentlyScanned, projnode.OnlineState);
                        GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, text);
                    } else {
                        string errMsg = string.Format("Could not find DSM node associated to project node '{0}'. Row style could not be set for this node.", projnode.Tagname);
                        GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, errMsg);
                    }
                } else {
                    string errMsg = string.Format("Could not find row for project node '{0}'", projnode.Tagname);
                    GlobalVariables.PWLogger.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, errMsg);
                }
                modDebug.TraceOut();
            }
        }


        /// <summary>
        /// Changes for project nodes without a row are ignored.
        /// </summary>
        private void UpdateProjectNodeTagname(IPACTwareProjectNode projectNode, string tagname) {
            Row r = this.GetRowByProjectNode(projectNode);
            if(r != null) {
                this.SetName(r, tagname);
            }
        }

        /// <summary>
        /// Linear search by reference over all rows; returns the first row whose node wraps the
        /// given project node, or null.
        /// </summary>
        private Row GetRowByProjectNode(IPACTwareProjectNode projnode) {
            foreach(Row r in this.fgTree.Rows) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node n = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                if(n != null && n.ProjectNode == projnode) {
                    return r;
                }
            }
            return null;
        }

        #endregion IPACTwareProjectNodeEvents Members

        /// <summary>
        /// Clears the scan list, both grids and the summary; re-posted to the UI thread when called
        /// from another thread.
        /// </summary>
        public void Reset() {
            if(this.InvokeRequired) {
                this.BeginInvoke(new MethodInvoker(this.Reset));
            } else {
                this.mNodesToScanSorted.Clear();
                this.RemoveRowsFromGrids();
                this.labelSummary.Text = string.Empty;
                this.pictureBoxSummary.Image = null;
            }
        }

        private void RemoveRowsFromGrids() {
            // FIRST_NODE_ROW_INDEX - 1 is 1, so only the header row stays: the tree loses its
            // dummy and device rows and the protocol grid every protocol row.
            this.RemoveRowsFromGrid(this.fgTree, FIRST_NODE_ROW_INDEX - 1);
            this.RemoveRowsFromGrid(this.fgProtocols, FIRST_NODE_ROW_INDEX - 1);
        }

        /// <summary>
        /// Removes all rows from startRowIndex to the end: 7 rows with start 1 removes 6; a grid
        /// with no more rows than startRowIndex is left alone.
        /// </summary>
        private void RemoveRowsFromGrid(C1FlexGrid flexGrid, int startRowIndex) {
            if(flexGrid != null &&
               flexGrid.Rows != null &&
               flexGrid.Rows.Count > startRowIndex) {
                flexGrid.Rows.RemoveRange(startRowIndex, flexGrid.Rows.Count - startRowIndex);
            }
        }

        /// <summary>
        /// Rebuilds everything from the host project on the UI thread: the old Manager saves its
        /// selections and is disposed first, then a new Manager is built from the project and the
        /// AddinBase root node, both grids are refilled, selections restored, the saved sort
        /// re-applied and the summary updated. The cursor is restored in the finally block.
        /// </summary>
        public void RebuildNodesAndGrids() {
            modDebug.TraceIn();
            if(this.InvokeRequired) {
                this.BeginInvoke(new MethodInvoker(this.RebuildNodesAndGrids));
            } else {
                this.Cursor = Cursors.WaitCursor;
                try {
                    this.SuspendLayout();
                    this.RememberSelectedNodesAndUnregisterEvents();
                    // The new Manager wraps the host object, the current project and the root node
                    // kept in AddinBase, which PrepareToRelease sets to null on unload.
                    this.mManager = new PWDiagnosisDeviceStateManager.BusinessObjects.Manager(this.mAddinBase.PWBO, this.mAddinBase.PWBO.Project(), this.mAddinBase.RootNode);
                    this.mRootNode = this.mManager.RootNode;
                    this.SetupFlexGrids();
                    this.ShowProtocols();
                    // Filling starts at the dummy row index, which makes ShowTree create the
                    // zero-height dummy row first.
                    this.ShowTree(this.mRootNode, DUMMY_ROOT_NODE_ROW_INDEX, 0);
                    this.LoadSelectedNodesAndRegisterManagerEvents();
                    // Rows were recreated in tree order, so the stored sort column and order are
                    // applied again.
                    if(!String.IsNullOrEmpty(this.mSortColumnName)) {
                        this.Sort(this.mSortColumnName, this.mSortOrder, this.fgTree);
                    }
                    this.UpdateDeviceStateSummary();
                    this.AdjustRowsSize();
                    this.ResumeLayout(false);
                } finally {
                    this.Cursor = this.DefaultCursor;
                }
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Rebuilds, then ticks the node with the given identifier when both the project and the
        /// new Manager know it; unknown identifiers are ignored.
        /// </summary>
        public void RebuildNodesAndGrids(string nodeIdToSelect) {
            modDebug.TraceIn();
            if(this.InvokeRequired) {
                Action<string> d = new Action<string>(this.RebuildNodesAndGrids);
                this.BeginInvoke(d, nodeIdToSelect);
                return;
            } else {
                this.Cursor = Cursors.WaitCursor;
                try {
                    this.RebuildNodesAndGrids();
                    // Runs after the rebuild, so mManager is the new Manager and GetNode searches
                    // the fresh tree.
                    IPACTwareProjectNode selNode = mAddinBase.PWBO.Project().GetProjectNode(nodeIdToSelect);
                    if(selNode != null) {
                        PWDiagnosisDeviceStateManager.BusinessObjects.Node selDsmNode = mManager.GetNode(nodeIdToSelect);
                        if(selDsmNode != null)
                            selDsmNode.Selected = true;
                    }
                } finally {
                    this.Cursor = Cursors.Default;
                }
            }

        }

        /// <summary>
        /// Fixed identifier with which the host identifies this control.
        /// </summary>
        public override string IPACTwareDescriptor_id { get { return "{98987B39-E17C-417e-9EEA-BFE64EF0798D}"; } }

        /// <summary>
        /// Loads an icon embedded in the assembly next to this type's namespace; a new Icon is
        /// created on every read.
        /// </summary>
        public override Icon IPACTwareInfomation_Icon { get { return new Icon(this.GetType(), "MONITOR.ICO"); } }

        /// <summary>
        /// Stores the new row position of each node after sorting
        /// </summary>
        private void fgTree_AfterSort(object sender, SortColEventArgs e) {
            // Starts at row 1, so the dummy row is visited too, but only rows with a node and a
            // project node get an index.
            for(int i = 1; i < this.fgTree.Rows.Count; i++) {
                Row r = this.fgTree.Rows[i];
                PWDiagnosisDeviceStateManager.BusinessObjects.Node dsmNode = null;
                if(r != null) {
                    dsmNode = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                }
                if(dsmNode != null && dsmNode.ProjectNode != null) {
                    dsmNode.SortIndex = r.Index;
                }
            }
        }

        /// <summary>
        /// Sort grid and set special image for sorted column
        /// </summary>
        private void fgTree_BeforeSort(object sender, SortColEventArgs e) {
            // Removes the image from the previously sorted column's header; the online state
            // header gets its connect icon back, since that header has no caption text.
            if(!String.IsNullOrEmpty(mSortColumnName)) {
                if((this.fgTree.GetCellImage(TITLE_BAR_ROW_INDEX, this.fgTree.Cols[mSortColumnName].Index)) != null) {
                    this.fgTree.SetCellImage(TITLE_BAR_ROW_INDEX, this.fgTree.Cols[mSortColumnName].Index, null);
                }
                if(mSortColumnName == Columns.ONLINESTATE.ToString()) {
                    this.fgTree.SetCellImage(TITLE_BAR_ROW_INDEX, this.fgTree.Cols[Columns.ONLINESTATE.ToString()].Index, mImageList.Images[mOnlineState]);
                }
            }
            // The clicked column's name is passed on; Sort maps it to its key column and records
            // it as the current sort.
            string colName = this.fgTree.Cols[e.Col].Name;
            Sort(colName, e.Order, this.fgTree);
        }

        /// <summary>
        /// Sort helper
        /// </summary>
        /// <param name="colName"></param>
        /// <param name="order"></param>
        /// <param name="flexGrid"></param>
        private void Sort(string colName, SortFlags order, C1FlexGrid flexGrid) {
            // Records the displayed column name for saving and for the next BeforeSort, then sorts
            // by the matching *_SORT key column where one exists, so STATUS sorts by enum value
            // and ADDRESS numerically.
            mSortColumnName = colName;
            mSortOrder = order;
            colName = GetSortColumnName(colName);
            int sortCol = flexGrid.Cols[colName].Index;
            // A node's children are sorted only when the row right below it is a device (ID_DEVICE)
            // project node. Top-level nodes sit under the dummy root row at index 1, so the loop starts
            // there.
            for(int i = 1; i < (flexGrid.Rows.Count); i++) {
                if(flexGrid.Rows[i].Node.Children > 0) {
                    // A node with children always has a following row, so i + 1 stays inside the
                    // grid.
                    Row r = flexGrid.Rows[i + 1];
                    PWDiagnosisDeviceStateManager.BusinessObjects.Node dsmNode = null;
                    if(r != null) {
                        dsmNode = r.UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node;
                    }
                    if(dsmNode != null &&
                       dsmNode.ProjectNode != null &&
                       dsmNode.ProjectNode.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE) {
                        // Sorts only the direct children of this node by the key column; deeper
                        // levels are handled when the loop reaches their parents.
                        flexGrid.Rows[i].Node.Sort(order, sortCol, sortCol);
                    }
                }
            }

            // Keeps the selected row visible after rows moved.
            if(flexGrid.RowSel > 0) {
                flexGrid.Rows[flexGrid.RowSel].Node.EnsureVisible();
            }
        }

        /// <summary>
        /// Maps a displayed column to its numeric key column: STATUS to STATUS_SORT, ONLINESTATE to
        /// ONLINESTATE_SORT and ADDRESS to ADDRESS_SORT; other names are returned unchanged.
        /// </summary>
        private string GetSortColumnName(String colName) {
            if(colName == Columns.STATUS.ToString()) {
                return Columns.STATUS_SORT.ToString();
            } else if(colName == Columns.ONLINESTATE.ToString()) {
                return Columns.ONLINESTATE_SORT.ToString();
            } else if(colName == Columns.ADDRESS.ToString()) {
                return Columns.ADDRESS_SORT.ToString();
            } else {
                return colName;
            }
        }

        /// <summary>
        /// Signature used to post EditNode with a row index.
        /// </summary>
        private delegate void EditNodeDelegate(int row);

        /// <summary>
        /// A left double-click posts EditNode for the row from the last MouseDown; it runs after
        /// the current mouse handling has finished, and rows at index 0 or -1 are skipped.
        /// </summary>
        private void fgTree_BeforeDoubleClick(object sender, BeforeMouseDownEventArgs e) {
            if(e.Button == MouseButtons.Left &&
               this.mLastClickedRowIndex > 0) {
                EditNodeDelegate d = new EditNodeDelegate(EditNode);
                BeginInvoke(d, this.mLastClickedRowIndex);
            }
        }

        /// <summary>
        /// Opens the host's parameter window for the row's project node; rows without a node, such
        /// as the dummy row, do nothing.
        /// </summary>
        private void EditNode(int row) {
            PWDiagnosisDeviceStateManager.BusinessObjects.Node n = (fgTree.Rows[row].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node);
            if(n != null) {
                (this.mAddinBase.PwuiKernel as IPACTwareUIKernelAction).DoProjectNodeAction(n.ProjectNode, PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, "");
            }
        }

        /// <summary>
        /// Same action as EditNode but run directly; it acts only when the last clicked row index
        /// is greater than 0 and the row carries a node.
        /// </summary>
        private void fgTree_DoubleClick(object sender, EventArgs e) {
            if(this.mLastClickedRowIndex > 0) {
                PWDiagnosisDeviceStateManager.BusinessObjects.Node nodeToProcess = (fgTree.Rows[this.mLastClickedRowIndex].UserData as PWDiagnosisDeviceStateManager.BusinessObjects.Node);
                if(nodeToProcess != null) {
                    (this.mAddinBase.PwuiKernel as IPACTwareUIKernelAction).DoProjectNodeAction(nodeToProcess.ProjectNode, PACTwareEnumUserinterfaceType.PW_FRM_PARAMETER, "");
                }
            }
        }

        /// <summary>
        /// After a font change the bold online and scan styles are rebuilt from the new NORMAL
        /// font; any exception while doing so is ignored.
        /// </summary>
        protected override void OnFontChanged(EventArgs e) {
            base.OnFontChanged(e);
            try {
                this.SetOnlineStylesToFlexGrid();
            } catch {
            }
        }
    }
}
