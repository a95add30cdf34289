/*
 * Shows diagnosis data in two grids: one bound to the manager's current-state view, and one bound
 * to the history view that is filled by importing a CSV file. After initialisation, only one of
 * their two tab pages is kept in the tab control at a time. Initialisation binds the grids,
 * restores each grid's column layout and sort from the registry, and hooks refreshes of the
 * current-state data. Loading clears both grids after confirmation, imports the file and swaps to
 * the history page; a later refresh of the current data swaps back. Unloading stores filter
 * settings on the source add-in and writes the layouts back to the registry.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using System.IO;
using System.Text;
using Microsoft.Win32;

using PWID;
using PWUtil4;
using PWDiagnosisStateView;
using C1.Data;
using PWDiagnosisStateView.BusinessObjects;


namespace PWDiagnosisStateView.GUI
{
    public class ctrlDiagnosisStateView : ctrlPWBase
    {

        /// <summary>
        /// Per-user key that layouts are read from first and always written to; the add-in key
        /// below is only a read fallback under the local machine hive.
        /// </summary>
        private const string c_RegKeyUserSettings = clsRegistry.CREGPATHUSER + "Settings";
        private const string c_RegKeyAddinSettings = clsRegistry.CREGPATHUSER + "PWADDIN";
        /// <summary>
        /// Same string as IPACTwareDescriptor_id returns; each grid's settings sit under this
        /// subkey plus "\Controls\" plus the grid's own key below.
        /// </summary>
        private const string c_SubKeyName = "{4CAF0B76-D1B3-4cca-B66A-752B598BAB0A}";
        private const string c_Grid_Col_Name_Serial_No = "Serial No";
        /// <summary>
        /// Registry key names keeping the current-state grid's and history grid's layouts apart, so
        /// each grid restores its own widths and sort.
        /// </summary>
        private const string c_Grid_UUID_CurrentStatus = "{020AE088-141E-4666-99BB-D9084C239A0E}";
        private const string c_Grid_UUID_History = "{05369BD2-7B9A-42ee-A0E8-FDB473F4E5C8}";

        private string mFileDialogFilter = "Comma separated files (*.csv)|*.csv";
        private string mFileDialogDefaultExt = "csv";
        /// <summary>
        /// Shared by the load and save dialogs; null until a dialog is first confirmed, so the
        /// first dialog opens at the system default folder.
        /// </summary>
        private String mFileDialogLastSelectedDirectory;

        private IPACTwareWindow m_PWWindow;
        private IPACTwareControlEvents m_PWEvent;
        private IPACTwareDiagnosisData mPWDiagnosisData;
        private IPACTwareDiagnosis mPWBODiagnosis;
        private AddinBase m_Source;
        private Manager mManager;
        private clsControlLanguageHelper m_Language;
        private String m_TabPageCurrentDeviceStateText = "Current device state";
        private String m_TabPageHistoryDeviceStateText = "Device state from file:";
        /// <summary>
        /// Appended to the history tab title and set when a file is loaded; it stays empty until
        /// then.
        /// </summary>
        private String m_HistoryFileNameCurrentlyDisplayed = "";

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel mPanelMain;
        private System.Windows.Forms.Panel mPanelTabControl;
        private System.Windows.Forms.Panel mPanelButtons;
        private System.Windows.Forms.Button mButtonSave;
        private System.Windows.Forms.Button mButtonClear;
        private System.Windows.Forms.Button mButtonLoad;
        private System.Windows.Forms.ListView mListView;
        private System.Windows.Forms.ColumnHeader mColSerialNumber;
        private System.Windows.Forms.ColumnHeader mColTimestamp;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage mTabPageCurrentState;
        private System.Windows.Forms.TabPage mTabPageHistory;
        private System.Windows.Forms.Panel mPanelGridCurrentState;
        private System.Windows.Forms.Panel mPanelGridHistory;
        private ctrlDiagnosisGrid mGridHistory;
        private ctrlDiagnosisGrid mGridCurrentState;

        public ctrlDiagnosisStateView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The grid is chosen by which page sits at index 0, not by SelectedTab, because
        /// ShowTabPage keeps only one of the two pages in the tab control.
        /// </summary>
        private C1FlexGrid CurrentlyDisplayedFlexGrid
        {
            get
            {
                C1FlexGrid result = null;
                if (tabControl1.TabPages[0] == mTabPageCurrentState)
                {
                    result = mGridCurrentState.FlexGrid;
                }
                else
                {  // mTabPageHistory
                    result = mGridHistory.FlexGrid;
                }
                return result;
            }
        }

        /// <summary>
        /// Same index-0 test as CurrentlyDisplayedFlexGrid, returning the wrapper control instead
        /// of its FlexGrid.
        /// </summary>
        private ctrlDiagnosisGrid CurrentlyDisplayedGrid
        {
            get
            {
                ctrlDiagnosisGrid result = null;
                if (tabControl1.TabPages[0] == mTabPageCurrentState)
                {
                    result = mGridCurrentState;
                }
                else
                {  // mTabPageHistory
                    result = mGridHistory;
                }
                return result;
            }
        }



        /// <summary>
        /// Rows.Count &gt; 1 is taken as "has data", so a grid holding a single row counts as
        /// empty. Clear follows that test for whichever grid is shown, but Save additionally
        /// requires the current-state grid to be the one shown.
        /// </summary>
        private void EnableDisableButtons()
        {
            C1FlexGrid fg = this.CurrentlyDisplayedFlexGrid;

            if (fg.Rows.Count > 1)
            {
                mButtonClear.Enabled = true;
            }
            else
            {
                mButtonClear.Enabled = false;
            }

            if ((fg.Rows.Count > 1) && (fg == mGridCurrentState.FlexGrid))
            {
                mButtonSave.Enabled = true;
            }
            else
            {
                mButtonSave.Enabled = false;
            }

        }

        private void SetLanguage()
        {
            // m_Language is created only in IPACTwareControl_Initialise, so a language change
            // arriving before that is ignored here.
            if (m_Language == null)
            {
                return;
            }

            // Provide access to the localized text strings for the Common and Text GUI.
            m_Language.Update();

            // Set the language tag for the window title
            if (m_PWWindow != null)
            {
                m_PWWindow.Caption = m_Language.GetString("ctrlDiagnosisStateView", "Diagnosis state view");
            }

            // Set the language tag for the tab titles
            m_TabPageCurrentDeviceStateText = m_Language.GetString("mTabPageCurrentState", "Current device state");
            mTabPageCurrentState.Text = m_TabPageCurrentDeviceStateText;
            m_TabPageHistoryDeviceStateText = m_Language.GetString("mTabPageHistory", "Device state from file:");
            // The history title is rebuilt from the localized prefix plus the loaded file name.
            // Before any load, this leaves the prefix followed by a single space.
            mTabPageHistory.Text = m_TabPageHistoryDeviceStateText + " " + m_HistoryFileNameCurrentlyDisplayed;
        }


        /// <summary>
        /// Registry value format is repeated "name|width|visible|" triplets in display order, as
        /// written by SaveGridLayout. Example: "Serial No|80|1|Status|0|0|" moves Serial No to
        /// position 0 (width 80, shown), then Status to position 1 (width 0, hidden).
        /// </summary>
        private void LoadGridLayout(C1FlexGrid gridData, string ctrlClassId)
        {
            modDebug.TraceIn();

            string _col_infos;
            int _loop = 0; // Loop index
            string _val; // Single key value of key group
            string _buffer = "";
            int _width = 0;
            string visible = "";
            Boolean bVis = false;
            Column col = null;

            // Get user column widths
            _col_infos = (string)clsRegistry.GetRegValue(Registry.CurrentUser, c_RegKeyUserSettings, c_SubKeyName + "\\Controls\\" + ctrlClassId, "ColWidth", "");
            // An empty per-user value falls back to the machine-wide add-in value; if both are
            // empty, the loop is skipped and the designer layout stays.
            if (_col_infos == "")
            {
                _col_infos = (string)clsRegistry.GetRegValue(Registry.LocalMachine, c_RegKeyAddinSettings, c_SubKeyName + "\\Controls\\" + ctrlClassId, "ColWidth", "");
            }

            _loop = 0;
            while (_col_infos != "")
            {
                col = null;
                string colname = clsStringUtil.NextString(ref _col_infos, "|", ref _buffer, true);
                _val = clsStringUtil.NextString(ref _col_infos, "|", ref _buffer, true);
                visible = clsStringUtil.NextString(ref _col_infos, "|", ref _buffer, true);
                if (_val != "")
                {
                    // A width that fails to parse empties _val, which ends the loop at the final
                    // else and leaves the remaining columns untouched.
                    try { _width = Convert.ToInt32(_val, 10); }
                    catch { _val = ""; }
                    if (_val != "") { gridData.Cols[_loop].Width = _width; }
                }
                if (_val != "")
                {
                    // A saved name that no longer exists in the grid also ends the loop.
                    if (gridData.Cols.IndexOf(colname) < 0) { _val = ""; }
                    else { col = gridData.Cols[colname]; }
                }
                // Only "1" and "0" are accepted; any other flag ends the loop, so a damaged value
                // applies at most the triplets before it.
                if (visible == "1") { bVis = true; }
                else if (visible == "0") { bVis = false; }
                else { visible = ""; }
                if (_val != "" && col != null && visible != "")
                {
                    // Moving the named column to position _loop, and then advancing, places the
                    // columns in saved order one position at a time.
                    col.Move(_loop);
                    col.Width = _width;
                    col.Visible = bVis;
                    _loop = _loop + 1;
                    // Stops once every position is filled, so surplus triplets from a grid with
                    // more columns are ignored.
                    if (_loop >= gridData.Cols.Count) { break; }
                }
                else
                {
                    break;
                }
            }

            modDebug.TraceOut();
        }



        /// <summary>
        /// Registry value format is "columnName;sortFlags" as written by SaveGridLayout, e.g.
        /// "Serial No;1". The user value is read first, with the machine-wide add-in value as
        /// fallback. Without any value, or on any exception, the grid sorts ascending by "Serial
        /// No".
        /// </summary>
        private void LoadSortSettings(ctrlDiagnosisGrid grid, string ctrlClassId)
        {
            try
            {
                string _col_sort_infos = "";
                string _val = "";
                _col_sort_infos = (string)clsRegistry.GetRegValue(Registry.CurrentUser, c_RegKeyUserSettings, c_SubKeyName + "\\Controls\\" + ctrlClassId, "ColSort", "");
                if (_col_sort_infos == "")
                {
                    _col_sort_infos = (string)clsRegistry.GetRegValue(Registry.LocalMachine, c_RegKeyAddinSettings, c_SubKeyName + "\\Controls\\" + ctrlClassId, "ColSort", "");
                }
                if (_col_sort_infos != "")
                {
                    string _column_name = clsStringUtil.NextString(ref _col_sort_infos, ";", ref _val, true);

                    // Get sort column
                    Column _col = null;
                    // An empty saved name falls back to the "Serial No" column.
                    if (!String.IsNullOrEmpty(_column_name))
                    {
                        _col = grid.FlexGrid.Cols[_column_name];
                    }
                    else
                    {
                        _col = grid.FlexGrid.Cols[c_Grid_Col_Name_Serial_No];
                    }

                    // If the column exists, set it as the sort column
                    if (_col != null)
                    {
                        grid.CurrentSortColumnName = _col.Name;
                    }
                    else
                    {
                        grid.CurrentSortColumnName = c_Grid_Col_Name_Serial_No;
                    }

                    try
                    {
                        // The second field is the integer value of the SortFlags enum; a missing
                        // or non-numeric field makes Convert throw, and that case sorts ascending
                        // instead.
                        grid.CurrentSortOrder = (SortFlags)Convert.ToInt32(clsStringUtil.NextString(ref _col_sort_infos, ";", ref _val, true), 10);
                    }
                    catch (Exception)
                    {
                        grid.CurrentSortOrder = SortFlags.Ascending;
                    }
                }
                else
                {
                    grid.CurrentSortColumnName = c_Grid_Col_Name_Serial_No;
                    grid.CurrentSortOrder = SortFlags.Ascending;
                }

                // Set sort column, set sort order
                grid.FlexGrid.Sort(grid.CurrentSortOrder, grid.CurrentSortColumnIndex);

            }
            catch (Exception ex)
            {
                ((IPACTwareLog)GlobalVariables.PWErrorHandler).Add(this, PACTwareEnumLogTyp.ID_LOG_ERROR, "Error occurred while trying to load sort settings for Diagnosis state view!" + Environment.NewLine + ex.ToString());
                grid.CurrentSortColumnName = c_Grid_Col_Name_Serial_No;
                grid.CurrentSortOrder = SortFlags.Ascending;
            }
        }


        /// <summary>
        /// Does nothing to the pages when the requested one is already present. The layout is
        /// copied before the swap because CopyDisplayedFlexGridLayout finds its source through the
        /// index-0 page; after the swap, that page would be the destination itself.
        /// </summary>
        private void ShowTabPage(TabPage tabPageToShow)
        {

            // Show tab page "Current State", when History is shown
            if (((tabPageToShow == mTabPageCurrentState) && (!tabControl1.TabPages.Contains(tabPageToShow))))
            {
                // Copy layout from history to current state
                CopyDisplayedFlexGridLayout(mGridCurrentState);

                tabControl1.TabPages.Remove(mTabPageHistory);
                tabControl1.TabPages.Add(mTabPageCurrentState);

                // The newly shown grid is re-sorted by its own sort properties, which the copy
                // above may just have replaced.
                mGridCurrentState.FlexGrid.Sort(mGridCurrentState.CurrentSortOrder, mGridCurrentState.CurrentSortColumnIndex);

            }

            // Show tab page "History", when Current State is shown
            if (((tabPageToShow == mTabPageHistory) && (!tabControl1.TabPages.Contains(tabPageToShow))))
            {
                // Copy layout from current state to history
                CopyDisplayedFlexGridLayout(mGridHistory);

                tabControl1.TabPages.Remove(mTabPageCurrentState);
                tabControl1.TabPages.Add(mTabPageHistory);

                mGridHistory.FlexGrid.Sort(mGridHistory.CurrentSortOrder, mGridHistory.CurrentSortColumnIndex);
            }

            // Runs even when no swap happened, so Save and Clear always match the page now shown.
            EnableDisableButtons();
        }

        /// <summary>
        /// Each source column's width, visibility, position and sort flag is applied to the
        /// destination column with the same name, so both grids must share column names. Moving
        /// each column to its source index while iterating in source order rebuilds the source
        /// order.
        /// </summary>
        private void CopyDisplayedFlexGridLayout(ctrlDiagnosisGrid destinationGrid)
        {
            ctrlDiagnosisGrid currentlyDisplayedGrid;
            C1FlexGrid fg;

            if (CurrentlyDisplayedFlexGrid == mGridCurrentState.FlexGrid)
            {
                currentlyDisplayedGrid = mGridCurrentState;
                fg = mGridCurrentState.FlexGrid;
            }
            else
            {
                currentlyDisplayedGrid = mGridHistory;
                fg = mGridHistory.FlexGrid;
            }

            C1FlexGrid fgDestination = destinationGrid.FlexGrid;
            Column col;
            foreach (Column colSrc in fg.Cols)
            {
                col = fgDestination.Cols[colSrc.Name];
                col.Width = colSrc.Width;
                col.Visible = colSrc.Visible;
                col.Move(colSrc.Index);
                col.Sort = colSrc.Sort;
            }

            // If history grid is sorted, sort current status grid
            if (currentlyDisplayedGrid.IsSorted)
            {
                destinationGrid.IsSorted = currentlyDisplayedGrid.IsSorted;
                destinationGrid.CurrentSortColumnName = currentlyDisplayedGrid.CurrentSortColumnName;
                destinationGrid.CurrentSortOrder = currentlyDisplayedGrid.CurrentSortOrder;
                fgDestination.Sort(currentlyDisplayedGrid.CurrentSortOrder, currentlyDisplayedGrid.CurrentSortColumnIndex);
            }
        }

        /// <summary>
        /// Attached only to the current-state grid. A refresh of current data while a file is shown
        /// clears the history data and returns to the current-state page; when that page is already
        /// shown, only the buttons are re-evaluated.
        /// </summary>
        private void FlexGrid_AfterDataRefresh(object sender, ListChangedEventArgs e)
        {
            if (this.CurrentlyDisplayedFlexGrid == mGridHistory.FlexGrid)
            {
                ClearDataSource(mGridHistory);
            }

            ShowTabPage(mTabPageCurrentState);

        }

        private DialogResult ShowSaveDiagnosisDataMessageBox()
        {

            string msgDefault = "Do you want to save current diagnosis data?";
            string titleDefault = "Save diagnosis data?";
            string msg = m_Language.GetString("saveDiagnosisDataMsg", msgDefault);
            string title = m_Language.GetString("saveDiagnosisDataTitle", titleDefault);

            MessageBoxButtons buttons = MessageBoxButtons.YesNoCancel;
            // Without a live source add-in or business object there may be nothing to return to,
            // so cancelling is not offered; Yes is the default button.
            if (m_Source.IsDisposed || (m_Source.PWBO == null))
            {
                // Do not show cancel button, if the add-in is already disposed
                // or the add-in's business object is already nulled
                buttons = MessageBoxButtons.YesNo;
            }

            return MessageBox.Show(msg, title, buttons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
        }







        #region IPACTware methods

        public override string IPACTwareDescriptor_id
        {
            get
            {
                return "{4CAF0B76-D1B3-4cca-B66A-752B598BAB0A}";
            }
        }

        public override Icon IPACTwareInfomation_Icon
        {
            get
            {
                // Icon(Type, string) loads the icon from a manifest resource scoped to this type's
                // namespace; a new Icon is created on every read.
                return new Icon(this.GetType(), "MONITOR.ICO");
            }
        }

        /// <summary>
        /// The order is significant. The grids must be initialised and bound before layouts and
        /// sort are restored. m_Language must exist before SetLanguage. The history page is removed
        /// before any swap, because the CurrentlyDisplayed properties read index 0. The event sink
        /// must also implement IPACTwareWindow, or the cast throws.
        /// </summary>
        public override Boolean IPACTwareControl_Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, String typinfo)
        {
            Boolean result = false;
            modDebug.TraceIn();

            base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);

            m_PWEvent = eventsink;
            m_PWWindow = (IPACTwareWindow)eventsink;

            m_Source = (AddinBase)srcobj;
            // Publishes this window's id on the source add-in; Unload resets it to an empty
            // string.
            m_Source.DiagnosisStateViewWndId = ((IPACTwareDescriptor)m_PWWindow).id;

            mManager = m_Source.Manager;

            mPWBODiagnosis = m_Source.PWBO as IPACTwareDiagnosis;
            mPWDiagnosisData = mPWBODiagnosis.PWDiagnosisData;
            // Passes this control to EnableGuiThreadAccess; Unload calls DisableGuiThreadAccess
            // before the grids are unloaded.
            mPWDiagnosisData.EnableGuiThreadAccess(this);

            this.mGridCurrentState.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            this.mGridCurrentState.SetDataSource(mManager.CurrentStateDataView);
            this.mGridHistory.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            this.mGridHistory.SetDataSource(mManager.HistoryStateDataView);

            m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);

            LoadGridLayout(mGridCurrentState.FlexGrid, c_Grid_UUID_CurrentStatus);
            LoadGridLayout(mGridHistory.FlexGrid, c_Grid_UUID_History);

            // Both pages are added by InitializeComponent, so removing history here leaves the
            // current-state page alone at index 0.
            tabControl1.TabPages.Remove(mTabPageHistory);
            mTabPageHistory.ToolTipText = m_HistoryFileNameCurrentlyDisplayed;

            LoadSortSettings(mGridCurrentState, c_Grid_UUID_CurrentStatus);
            LoadSortSettings(mGridHistory, c_Grid_UUID_History);

            // The Load handlers restore filter settings kept on m_Source by a previous Unload,
            // applied when each grid control is first loaded.
            mGridHistory.Load += new System.EventHandler(mGridHistory_Load);
            mGridCurrentState.Load += new System.EventHandler(mGridCurrentState_Load);

            SetLanguage();

            mGridCurrentState.FlexGrid.AfterDataRefresh += new ListChangedEventHandler(FlexGrid_AfterDataRefresh);

            EnableDisableButtons();

            result = true;
            modDebug.TraceOut();

            return result;
        }



        /// <summary>
        /// Filter settings are copied onto the source add-in first, so a later instance can reapply
        /// them in its grid Load handlers. proceedToUnload is never changed here, so the cleanup
        /// block always runs. After this call, m_Source is null, and handlers that use it must not
        /// run.
        /// </summary>
        public override Boolean IPACTwareControl_Unload()
        {
            Boolean result = false;


            Boolean proceedToUnload = true;

            modDebug.TraceIn();

            m_Source.FilterSettingsCurrentStateGrid = mGridCurrentState.GetCurrentFilterSettings();
            m_Source.FilterSettingsHistoryStateGrid = mGridHistory.GetCurrentFilterSettings();


            if (proceedToUnload)
            {
                if (m_PWEvent != null)
                {
                    m_PWEvent.OnUnload();
                }

                if (mPWDiagnosisData != null)
                {
                    mPWDiagnosisData.DisableGuiThreadAccess();
                }


                if (m_Source != null)
                {
                    m_Source.DiagnosisStateViewWndId = "";
                }

                SaveGridLayout();

                // Unsubscribing with a new delegate works because delegates compare equal by
                // target and method.
                mGridHistory.Load -= new System.EventHandler(mGridHistory_Load);
                mGridCurrentState.Load -= new System.EventHandler(mGridCurrentState_Load);

                mGridCurrentState.FlexGrid.AfterDataRefresh -= new ListChangedEventHandler(FlexGrid_AfterDataRefresh);

                this.mGridCurrentState.IPACTwareControl_Unload();
                this.mGridHistory.IPACTwareControl_Unload();

                m_PWEvent = null;
                m_PWWindow = null;
                m_Source = null;

                result = true;
            }

            modDebug.TraceOut();

            return result;
        }


        private void mGridCurrentState_Load(Object sender, EventArgs e)
        {
            this.mGridCurrentState.SetFilterSettings(m_Source.FilterSettingsCurrentStateGrid);
        }

        private void mGridHistory_Load(Object sender, EventArgs e)
        {
            this.mGridHistory.SetFilterSettings(m_Source.FilterSettingsHistoryStateGrid);
        }


        /// <summary>
        /// True when the source add-in reference has been cleared, as Unload does, or its business
        /// object is null.
        /// </summary>
        private Boolean IsQuanevelShutdown()
        {
            Boolean pwShutdown = ((m_Source == null) || (m_Source.PWBO == null));
            return pwShutdown;
        }

        /// <summary>
        /// Each grid's layout and sort is written under its own registry key.
        /// </summary>
        private void SaveGridLayout()
        {
            // Both grids are saved on each call, the displayed one and the hidden one alike.
            SaveGridLayout(c_Grid_UUID_CurrentStatus, mGridCurrentState);
            SaveGridLayout(c_Grid_UUID_History, mGridHistory);
        }


        private void SaveGridLayout(string controlUUID, ctrlDiagnosisGrid grid)
        {
            string col_infos;
            Int32 _loop = 0;
            C1FlexGrid fg = grid.FlexGrid;

            if (fg != null)
            {
                col_infos = "";
                for (_loop = 0; _loop < fg.Cols.Count; _loop++)
                {
                    // Builds one "name|width|visible|" triplet per column in current display
                    // order, e.g. "Serial No|80|1|", including hidden columns, which
                    // LoadGridLayout reads back.
                    col_infos = col_infos + fg.Cols[_loop].Name + "|" + fg.Cols[_loop].Width.ToString() + "|" + (fg.Cols[_loop].Visible ? "1" : "0") + "|";
                }
                PWUtil4.clsRegistry.SetRegValue(Registry.CurrentUser, c_RegKeyUserSettings, c_SubKeyName + "\\Controls\\" + controlUUID, "ColWidth", col_infos);

                // Stored as "name;integer sort flags", the format LoadSortSettings parses.
                col_infos = grid.FlexGrid.Cols[grid.CurrentSortColumnName].Name + ";" + ((int)grid.CurrentSortOrder).ToString();
                PWUtil4.clsRegistry.SetRegValue(Registry.CurrentUser, c_RegKeyUserSettings, c_SubKeyName + "\\Controls\\" + controlUUID, "ColSort", col_infos);
            }
        }


        public override int IPACTwareControl_Language
        {
            // Reports the add-in's selected LCID when available; otherwise the base value.
            get
            {
                if (m_Source != null && m_Source.MainLanguage != null)
                {
                    return m_Source.MainLanguage.SelectedLCID;
                }
                return base.IPACTwareControl_Language;
            }
            set
            {
                modDebug.TraceIn();
                // The setter pushes the LCID to the add-in's language object without the second
                // option, relabels this control through SetLanguage, and forwards the value to
                // both child grids.
                base.IPACTwareControl_Language = value;
                if (m_Source != null && m_Source.MainLanguage != null)
                {
                    m_Source.MainLanguage.SetLanguageLcid(value, false);
                }
                this.SetLanguage();

                if (mGridCurrentState != null)
                {
                    this.mGridCurrentState.IPACTwareControl_Language = value;
                }
                if (mGridHistory != null)
                {
                    this.mGridHistory.IPACTwareControl_Language = value;
                }

                modDebug.TraceOut();
            }
        }
        #endregion




        private void mButtonClear_Click(object sender, EventArgs e)
        {
            ClearDisplayedData(true);
        }

        /// <summary>
        /// Returns true when the shown grid is empty or the user confirmed, and false when the user
        /// declined. Confirmation clears both grids, not just the shown one. With showMessage
        /// false, it clears without asking.
        /// </summary>
        private Boolean ClearDisplayedData(Boolean showMessage)
        {
            Boolean result = true;
            modDebug.TraceIn();

            if (this.CurrentlyDisplayedFlexGrid.Rows.Count > 1)
            {

                result = false;

                DialogResult msgResult = DialogResult.Yes;
                if (showMessage)
                {
                    string msg = m_Source.MainLanguage.GetString("ctrlDiagnosisStateView", "msgClear", "The current displayed data will be deleted. Are you sure?");
                    string title = m_Source.MainLanguage.GetString("ctrlDiagnosisStateView", "msgTitleClear", "Delete data");
                    // No is the default button, so pressing Enter keeps the data.
                    msgResult = MessageBox.Show(msg, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                }

                if (msgResult == DialogResult.Yes)
                {
                    result = true;
                    ClearDataSource(mGridCurrentState);
                    ClearDataSource(mGridHistory);

                    // Switch to current status and sort settings
                    ShowTabPage(mTabPageCurrentState);

                    mGridCurrentState.ResetFilter();
                    mGridHistory.ResetFilter();

                    EnableDisableButtons();
                }

            }

            modDebug.TraceOut();
            return result;
        }


        private void ClearDataSource(ctrlDiagnosisGrid gridToClear)
        {
            // Remove event handler to prevent the history grid to be cleared while
            // displaying the Current State tab page
            gridToClear.FlexGrid.AfterDataRefresh -= new ListChangedEventHandler(gridToClear.mGridDiagnosisState_AfterDataRefresh);

            C1DataView dv = gridToClear.FlexGrid.DataSource as C1DataView;

            // The data view's TableName selects which table in the shared diagnosis data is
            // cleared.
            mManager.DiagnosisData.Clear(dv.TableName);

            // Remove-then-add leaves exactly one subscription if one existed before, and adds one
            // if none did.
            gridToClear.FlexGrid.AfterDataRefresh += new ListChangedEventHandler(gridToClear.mGridDiagnosisState_AfterDataRefresh);
        }

        private void mButtonLoad_Click(object sender, EventArgs e)
        {
            // Loading is refused while a diagnosis scan is active; the user gets an information
            // box instead.
            if (!mPWBODiagnosis.IsActive)
            {
                LoadData();
            }
            else
            {
                string msg = "Loading diagnosis data is not possible while diagnosis scan is active.\nPlease wait until scan is finished.";
                string title = "Diagnosis scan is still active!";

                string localizedMsg = m_Language.GetString("scanStillActiveMsg", msg);
                string localizedTitle = m_Language.GetString("scanStillActiveTitle", title);
                MessageBox.Show(localizedMsg, localizedTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        private void LoadData()
        {
            modDebug.TraceIn();

            OpenFileDialog oDialog = new OpenFileDialog();

            oDialog.Filter = mFileDialogFilter;
            oDialog.DefaultExt = mFileDialogDefaultExt;
            if (!String.IsNullOrEmpty(mFileDialogLastSelectedDirectory))
            {
                oDialog.InitialDirectory = mFileDialogLastSelectedDirectory;
            }

            DialogResult result = oDialog.ShowDialog();
            if (DialogResult.OK == result)
            {
                // Loading needs both grids cleared first. If the user declines, nothing is
                // imported and the chosen folder is not remembered.
                Boolean isClearSuccessful = ClearDisplayedData(true);
                if (isClearSuccessful)
                {
                    mFileDialogLastSelectedDirectory = Path.GetDirectoryName(oDialog.FileName);

                    m_HistoryFileNameCurrentlyDisplayed = oDialog.FileName;
                    // The tab title is updated before import, so it names the file even while the
                    // page is hidden.
                    mTabPageHistory.Text = m_TabPageHistoryDeviceStateText + " " + m_HistoryFileNameCurrentlyDisplayed;

                    mManager.DiagnosisData.ImportFromCsv(oDialog.FileName);

                    // The swap copies the current grid's layout onto the history grid and then
                    // shows it.
                    ShowTabPage(mTabPageHistory);

                    EnableDisableButtons();
                }
            }

            modDebug.TraceOut();
        }

        private void mButtonSave_Click(object sender, EventArgs e)
        {
            SaveDiagnosisData();
        }

        /// <summary>
        /// Returns the dialog result so a caller can tell whether the user cancelled. On OK, it
        /// exports the manager's diagnosis data with a header row and remembers the folder for both
        /// dialogs.
        /// </summary>
        private DialogResult SaveDiagnosisData()
        {

            DialogResult result = DialogResult.None;
            modDebug.TraceIn();

            SaveFileDialog sDialog = new SaveFileDialog();
            sDialog.Filter = mFileDialogFilter;
            sDialog.DefaultExt = mFileDialogDefaultExt;
            if (!String.IsNullOrEmpty(mFileDialogLastSelectedDirectory))
            {
                sDialog.InitialDirectory = mFileDialogLastSelectedDirectory;
            }

            result = sDialog.ShowDialog();
            if (DialogResult.OK == result)
            {
                mFileDialogLastSelectedDirectory = Path.GetDirectoryName(sDialog.FileName);

                Boolean writeHeader = true;
                mManager.DiagnosisData.ExportToCsv(sDialog.FileName, writeHeader);
            }
            modDebug.TraceOut();

            return result;
        }


        protected override void Dispose(bool disposing)
        {
            // components is never assigned in this class, so only the base disposal normally does
            // work here.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: the tab control and list view both fill the same panel, and the buttons
        /// are docked at the bottom, anchored right. Both tab pages start in the tab control until
        /// initialisation removes the history page.
        /// </summary>
        private void InitializeComponent()
        {
            this.mPanelMain = new System.Windows.Forms.Panel();
            this.mPanelTabControl = new System.Windows.Forms.Panel();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.mTabPageCurrentState = new System.Windows.Forms.TabPage();
            this.mPanelGridCurrentState = new System.Windows.Forms.Panel();
            this.mGridCurrentState = new ctrlDiagnosisGrid();
            this.mTabPageHistory = new System.Windows.Forms.TabPage();
            this.mPanelGridHistory = new System.Windows.Forms.Panel();
            this.mGridHistory = new ctrlDiagnosisGrid();
            this.mListView = new System.Windows.Forms.ListView();
            this.mColSerialNumber = new System.Windows.Forms.ColumnHeader();
            this.mColTimestamp = new System.Windows.Forms.ColumnHeader();
            this.mPanelButtons = new System.Windows.Forms.Panel();
            this.mButtonLoad = new System.Windows.Forms.Button();
            this.mButtonSave = new System.Windows.Forms.Button();
            this.mButtonClear = new System.Windows.Forms.Button();
            this.mPanelMain.SuspendLayout();
            this.mPanelTabControl.SuspendLayout();
            this.tabControl1.SuspendLayout();
            this.mTabPageCurrentState.SuspendLayout();
            this.mPanelGridCurrentState.SuspendLayout();
            this.mTabPageHistory.SuspendLayout();
            this.mPanelGridHistory.SuspendLayout();
            this.mPanelButtons.SuspendLayout();
            this.SuspendLayout();
            // 
            // mPanelMain
            // 
            this.mPanelMain.Controls.Add(this.mPanelTabControl);
            this.mPanelMain.Controls.Add(this.mPanelButtons);
            this.mPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanelMain.Location = new System.Drawing.Point(0, 0);
            this.mPanelMain.Name = "mPanelMain";
            this.mPanelMain.Size = new System.Drawing.Size(668, 267);
            this.mPanelMain.TabIndex = 0;
            // 
            // mPanelTabControl
            // 
            this.mPanelTabControl.Controls.Add(this.tabControl1);
            this.mPanelTabControl.Controls.Add(this.mListView);
            this.mPanelTabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanelTabControl.Location = new System.Drawing.Point(0, 0);
            this.mPanelTabControl.Name = "mPanelTabControl";
            this.mPanelTabControl.Size = new System.Drawing.Size(668, 233);
            this.mPanelTabControl.TabIndex = 1;
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.mTabPageCurrentState);
            this.tabControl1.Controls.Add(this.mTabPageHistory);
            this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabControl1.Location = new System.Drawing.Point(0, 0);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(668, 233);
            this.tabControl1.TabIndex = 3;
            // 
            // mTabPageCurrentState
            // 
            this.mTabPageCurrentState.Controls.Add(this.mPanelGridCurrentState);
            this.mTabPageCurrentState.Location = new System.Drawing.Point(4, 22);
            this.mTabPageCurrentState.Name = "mTabPageCurrentState";
            this.mTabPageCurrentState.Padding = new System.Windows.Forms.Padding(3);
            this.mTabPageCurrentState.Size = new System.Drawing.Size(660, 204);
            this.mTabPageCurrentState.TabIndex = 0;
            this.mTabPageCurrentState.Text = "Current device state";
            this.mTabPageCurrentState.UseVisualStyleBackColor = true;
            // 
            // mPanelGridCurrentState
            // 
            this.mPanelGridCurrentState.Controls.Add(this.mGridCurrentState);
            this.mPanelGridCurrentState.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanelGridCurrentState.Location = new System.Drawing.Point(3, 3);
            this.mPanelGridCurrentState.Name = "mPanelGridCurrentState";
            this.mPanelGridCurrentState.Size = new System.Drawing.Size(654, 198);
            this.mPanelGridCurrentState.TabIndex = 3;
            // 
            // mGridCurrentState
            // 
            this.mGridCurrentState.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mGridCurrentState.IPACTwareControl_Language = 0;
            this.mGridCurrentState.Location = new System.Drawing.Point(0, 0);
            this.mGridCurrentState.Name = "mGridCurrentState";
            this.mGridCurrentState.Size = new System.Drawing.Size(654, 198);
            this.mGridCurrentState.TabIndex = 0;
            // 
            // mTabPageHistory
            // 
            this.mTabPageHistory.Controls.Add(this.mPanelGridHistory);
            this.mTabPageHistory.Location = new System.Drawing.Point(4, 22);
            this.mTabPageHistory.Name = "mTabPageHistory";
            this.mTabPageHistory.Padding = new System.Windows.Forms.Padding(3);
            this.mTabPageHistory.Size = new System.Drawing.Size(660, 207);
            this.mTabPageHistory.TabIndex = 1;
            this.mTabPageHistory.Text = "Device state from file:";
            this.mTabPageHistory.UseVisualStyleBackColor = true;
            // 
            // mPanelGridHistory
            // 
            this.mPanelGridHistory.Controls.Add(this.mGridHistory);
            this.mPanelGridHistory.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mPanelGridHistory.Location = new System.Drawing.Point(3, 3);
            this.mPanelGridHistory.Name = "mPanelGridHistory";
            this.mPanelGridHistory.Size = new System.Drawing.Size(654, 201);
            this.mPanelGridHistory.TabIndex = 6;
            // 
            // mGridHistory
            // 
            this.mGridHistory.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mGridHistory.IPACTwareControl_Language = 0;
            this.mGridHistory.Location = new System.Drawing.Point(0, 0);
            this.mGridHistory.Name = "mGridHistory";
            this.mGridHistory.Size = new System.Drawing.Size(654, 201);
            this.mGridHistory.TabIndex = 0;
            // 
            // mListView
            // 
            this.mListView.BackColor = System.Drawing.SystemColors.Control;
            this.mListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.mColSerialNumber,
            this.mColTimestamp});
            this.mListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mListView.Location = new System.Drawing.Point(0, 0);
            this.mListView.Name = "mListView";
            this.mListView.Size = new System.Drawing.Size(668, 233);
            this.mListView.TabIndex = 0;
            this.mListView.UseCompatibleStateImageBehavior = false;
            // 
            // mColSerialNumber
            // 
            this.mColSerialNumber.Text = "Serial No.";
            // 
            // mColTimestamp
            // 
            this.mColTimestamp.Text = "Timestamp";
            // 
            // mPanelButtons
            // 
            this.mPanelButtons.BackColor = System.Drawing.SystemColors.Control;
            this.mPanelButtons.Controls.Add(this.mButtonLoad);
            this.mPanelButtons.Controls.Add(this.mButtonSave);
            this.mPanelButtons.Controls.Add(this.mButtonClear);
            this.mPanelButtons.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.mPanelButtons.Location = new System.Drawing.Point(0, 233);
            this.mPanelButtons.Name = "mPanelButtons";
            this.mPanelButtons.Size = new System.Drawing.Size(668, 34);
            this.mPanelButtons.TabIndex = 0;
            // 
            // mButtonLoad
            // 
            this.mButtonLoad.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.mButtonLoad.Location = new System.Drawing.Point(411, 6);
            this.mButtonLoad.Name = "mButtonLoad";
            this.mButtonLoad.Size = new System.Drawing.Size(80, 22);
            this.mButtonLoad.TabIndex = 2;
            this.mButtonLoad.Text = "Load";
            this.mButtonLoad.UseVisualStyleBackColor = true;
            this.mButtonLoad.Click += new System.EventHandler(this.mButtonLoad_Click);
            // 
            // mButtonSave
            // 
            this.mButtonSave.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.mButtonSave.Location = new System.Drawing.Point(496, 6);
            this.mButtonSave.Name = "mButtonSave";
            this.mButtonSave.Size = new System.Drawing.Size(80, 22);
            this.mButtonSave.TabIndex = 1;
            this.mButtonSave.Text = "Save";
            this.mButtonSave.UseVisualStyleBackColor = true;
            this.mButtonSave.Click += new System.EventHandler(this.mButtonSave_Click);
            // 
            // mButtonClear
            // 
            this.mButtonClear.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.mButtonClear.Location = new System.Drawing.Point(581, 6);
            this.mButtonClear.Name = "mButtonClear";
            this.mButtonClear.Size = new System.Drawing.Size(80, 22);
            this.mButtonClear.TabIndex = 0;
            this.mButtonClear.Text = "Clear";
            this.mButtonClear.UseVisualStyleBackColor = true;
            this.mButtonClear.Click += new System.EventHandler(this.mButtonClear_Click);
            // 
            // ctrlDiagnosisStateView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.mPanelMain);
            this.Name = "ctrlDiagnosisStateView";
            this.Size = new System.Drawing.Size(668, 267);
            this.mPanelMain.ResumeLayout(false);
            this.mPanelTabControl.ResumeLayout(false);
            this.tabControl1.ResumeLayout(false);
            this.mTabPageCurrentState.ResumeLayout(false);
            this.mPanelGridCurrentState.ResumeLayout(false);
            this.mTabPageHistory.ResumeLayout(false);
            this.mPanelGridHistory.ResumeLayout(false);
            this.mPanelButtons.ResumeLayout(false);
            this.ResumeLayout(false);

        }

    }
}
