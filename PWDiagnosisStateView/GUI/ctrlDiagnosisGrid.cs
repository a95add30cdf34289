/*
 * Shows diagnosis-state rows from a bound data view in a grid. It draws the Status column as icons
 * and the Device tag column with the node's catalogue icon, and turns the filter panel into a
 * row-filter expression for the diagnosis data. IPACTwareControl_Initialise stores the add-in
 * source and language helper, which nearly every later step dereferences, so it must run before
 * Load, data refreshes or filtering. SetDataSource binds a table view and shapes its columns; the
 * Perform, Reset and SetFilterSettings paths all end in PerformFiltering, which joins the state,
 * device-tag and time-range conditions with AND. Mouse handlers add tooltips, context menus, node
 * selection, a double-click properties action and a timestamp sort that breaks ties by Serial No.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using PWID;
using PWUtil4;
using System.Drawing;
using C1.Data;
using C1.Win.C1FlexGrid;
using System.Text;

namespace PWDiagnosisStateView.GUI
{
    public partial class ctrlDiagnosisGrid : PWUtil4.ctrlPWBase
    {
        #region constants
        /// <summary>
        /// Row 0 is the fixed header row, so data rows start at index 1; SelectProjectNode treats
        /// anything below this as a header or empty-area click.
        /// </summary>
        private const int FIRST_ROW_NODE = 1;

        // CellStyle ids
        private const string CSTYLE_OFFLINE          = "NORMAL";
        private const string CSTYLE_NORMAL           = "NORMAL";
        /// <summary>
        /// The constructor gives this style and ONLINEHIGHLIGHT a bold copy of the font read
        /// through CSTYLE_OFFLINE; if either style is absent, the exception is swallowed there and
        /// construction continues.
        /// </summary>
        private const string CSTYLE_ONLINE           = "ONLINE"; 
        private const string CSTYLE_ONLINEHIGHLIGHT  = "ONLINEHIGHLIGHT";

        // fallback texts
        private const string CSTATE_ACTIVE               = "Ok";
        private const string CSTATE_FAILURE              = "Failure";
        private const string CSTATE_NOT_SUPPORTED        = "Not supported";
        private const string CSTATE_MAINTENANCE_REQUIRED = "Maintenance required";
        private const string CSTATE_OUT_OF_SPEC          = "Out of specification";
        private const string CSTATE_CHECK_FUNCTION       = "Check function";
        private const string CSTATE_PASSIVE              = "Passive";
        #endregion

        #region Definition of private members
        /// <summary>
        /// Add-in object received in IPACTwareControl_Initialise and cleared in
        /// IPACTwareControl_Unload. It gives access to the diagnosis data manager, the project, the
        /// UI kernel and the main language, and most methods use it without a null check.
        /// </summary>
        private AddinBase m_Source;

        /// <summary>
        /// Created in IPACTwareControl_Initialise; while it is null, SetLanguage returns without
        /// translating anything.
        /// </summary>
        private clsControlLanguageHelper m_Language;
        
        // all state names that may appear in the diagnosis state grid
        private string[] m_HeaderToolTip     = new string[7];
        /// <summary>
        /// These start as the English constants and are replaced by SetLanguageForDiagnosisStates;
        /// GetStateText reads them for tooltips, so until translation has run the tooltips show the
        /// English names.
        /// </summary>
        private string m_ActiveText          = CSTATE_ACTIVE;
        private string m_FailureText         = CSTATE_FAILURE;
        private string m_NotSupportedText    = CSTATE_NOT_SUPPORTED;
        private string m_MaintenanceRequiredText = CSTATE_MAINTENANCE_REQUIRED;
        private string m_OutOfSpecText       = CSTATE_OUT_OF_SPEC;
        private string m_CheckFunctionText   = CSTATE_CHECK_FUNCTION;
        private string m_PassiveText         = CSTATE_PASSIVE;

        /// <summary>
        /// Maps a diagnosis state id to its filter check box. GetSelectedStatesConditionText turns
        /// each checked entry into a [Status] comparison, and the hover handler uses it to find the
        /// id of the hovered box. The capacity taken from the image list count is only a sizing
        /// hint.
        /// </summary>
        private Dictionary<UInt16, CheckBox> mStateCheckBoxes;
        /// <summary>
        /// Shared tooltip for the grid, the date pickers and the state boxes; it is created inside
        /// the components container, so it is disposed together with it in Dispose.
        /// </summary>
        private ToolTip mToolTip;
        /// <summary>
        /// Uses the same state-id keys as mStateCheckBoxes but maps them to the icons shown above
        /// the check boxes; it is used only for hover tooltips.
        /// </summary>
        private Dictionary<UInt16, PictureBox> mStatePictureBoxes;

        /// <summary>
        /// Name of the column whose header currently holds the custom sort arrow. It starts at
        /// Serial No, so the first AfterSort clears that header's image before drawing the new
        /// arrow.
        /// </summary>
        private string mCurrentSortColumnName   = "Serial No";
        private SortFlags mCurrentSortOrder;

        /// <summary>
        /// Row under the last mouse press, written for every button in
        /// mGridDiagnosisState_MouseDown. The double-click handler reads it instead of doing its
        /// own hit test, and a header or empty-area press leaves it at 0 or below, which disables
        /// the edit action.
        /// </summary>
        private int mLastClickedRow;

        /// <summary>
        /// Checked state each picker had just before RefreshDateTimePickerValues assigns a new
        /// Value. DateTimePicker_ValueChanged writes it back, so setting a default value does not
        /// change whether that date limit is in use.
        /// </summary>
        private bool mLastCheckedStateOfDateTimePickerFrom;
        private bool mLastCheckedStateOfDateTimePickerTo;

        /// <summary>
        /// When true, every grid data refresh moves the pickers to the bound table's oldest and
        /// newest timestamps. The Perform filter button sets it to false so later refreshes keep
        /// the user's chosen limits, and ResetFilter sets it back to true.
        /// </summary>
        private bool mUpdateDateTimePickerValues = true;
        #endregion

        #region construction
        public ctrlDiagnosisGrid()
        {
            // The child controls must exist before the state maps are filled and the grid styles
            // are read, so this runs first.
            InitializeComponent();

            mToolTip = new ToolTip(components);
            
            // The state maps are filled before any hover or filter handler that reads them can
            // fire.
            InitStateCheckBoxes();
            InitStatePictureBoxes();

            // Style lookups by name throw if the resource-defined styles are missing; the catch
            // keeps the default fonts and lets construction finish.
            try
            {
                // Load sets the initial picker values through m_Source, so the host must call
                // IPACTwareControl_Initialise before the control is loaded.
                this.Load += new EventHandler(ctrlDiagnosisGrid_Load);

                // highlight style changes depending on control focus
                this.mGridDiagnosisState.Enter += new System.EventHandler(this.mGridDiagnosisState_Enter);
                this.mGridDiagnosisState.Leave += new System.EventHandler(this.mGridDiagnosisState_Leave);

                // workaround to match font setting of installation: cells always use same font
                this.mGridDiagnosisState.Styles[CSTYLE_OFFLINE].Font = 
                    new Font("Tahoma", this.mGridDiagnosisState.Styles[CSTYLE_OFFLINE].Font.Size);

                // default value: bold style
                this.mGridDiagnosisState.Styles[CSTYLE_ONLINE].Font = 
                    new Font(this.mGridDiagnosisState.Styles[CSTYLE_OFFLINE].Font, FontStyle.Bold);
                this.mGridDiagnosisState.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = 
                    new Font(this.mGridDiagnosisState.Styles[CSTYLE_OFFLINE].Font, FontStyle.Bold);
            }
            catch(Exception)
            { /* If these Styles are not available it is no problem. */ }

            // The grid starts with the unfocused highlight look; the Enter and Leave handlers
            // switch it from then on.
            ChangeHighlightStyle(false);

            // Owner drawing lets OnOwnerDrawCell replace Status values with icons and add the
            // device icon to Device tag cells.
            this.mGridDiagnosisState.DrawMode        = DrawModeEnum.OwnerDraw;
            this.mGridDiagnosisState.OwnerDrawCell  += new OwnerDrawCellEventHandler(this.OnOwnerDrawCell);
        }

        /// <summary>
        /// Both helper styles are created on the first call only. _HighlightOriginal must be copied
        /// before Highlight is first changed, or the grid's own focus colors would be lost; because
        /// the constructor's first call passes false, this copy captures the untouched style. The
        /// chosen helper's colors and border are then copied into the live Highlight style instead
        /// of replacing the style object.
        /// </summary>
        private void ChangeHighlightStyle(bool activated)
        {
            //
            // two highlight modes:
            // -inactive grid is always in status 'not focused'
            // -active grid is focused
            //
            
            if (!this.mGridDiagnosisState.Styles.Contains("_HighlightOriginal"))
            {
                this.mGridDiagnosisState.Styles.Add("_HighlightOriginal", this.mGridDiagnosisState.Styles.Highlight);
            }
            if (!mGridDiagnosisState.Styles.Contains("_HighlightInactive"))
            {
                // The inactive look uses control background, window text and a light vertical
                // border, so the selected row stays visible but muted while the grid has no focus.
                CellStyle cellStyle = this.mGridDiagnosisState.Styles.Add("_HighlightInactive",
                                                                          this.mGridDiagnosisState.Styles.Highlight);
                cellStyle.BackColor = SystemColors.Control;
                cellStyle.ForeColor = SystemColors.WindowText;
                cellStyle.Border.Color = SystemColors.ControlLightLight;
                cellStyle.Border.Direction = BorderDirEnum.Vertical;
            }

            CellStyle highlightStyle = activated ? this.mGridDiagnosisState.Styles["_HighlightOriginal"]
                                                 : this.mGridDiagnosisState.Styles["_HighlightInactive"];
            
            // Only these four properties are carried over; every other Highlight property keeps
            // the value it already had.
            this.mGridDiagnosisState.Styles.Highlight.BackColor = highlightStyle.BackColor;
            this.mGridDiagnosisState.Styles.Highlight.ForeColor = highlightStyle.ForeColor;
            this.mGridDiagnosisState.Styles.Highlight.Border.Color = highlightStyle.Border.Color;
            this.mGridDiagnosisState.Styles.Highlight.Border.Direction = highlightStyle.Border.Direction;
        }

        private void mGridDiagnosisState_Enter(object sender, EventArgs e)
        {
            ChangeHighlightStyle(true);
        }

        private void mGridDiagnosisState_Leave(object sender, EventArgs e)
        {
            ChangeHighlightStyle(false);
        }

        /// <summary>
        /// Each icon is looked up by the string keys given to the image list. A key that is not in
        /// the list returns no image, and that picture box then stays empty.
        /// </summary>
        private void InitStatePictureBoxes()
        {
            mStatePictureBoxes = new Dictionary<UInt16, PictureBox>(mImageListStatus.Images.Count);
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.CheckFunction_0x7,  mPictureBoxCheckFunction       );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.Active_0x0,         mPictureBoxActive              );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.Passive_0xFE,       mPictureBoxPassive             );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.Failure_0x3,        mPictureBoxFailure             );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.MainReq_0x1,        mPictureBoxMaintenanceRequired );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.NotSuppOrNoData,    mPictureBoxNotSupported        );
            mStatePictureBoxes.Add((UInt16) ENUM_DiagnosisStates.OutOfSpec_0x4,      mPictureBoxOutOfSpec           );

            mPictureBoxCheckFunction.Image       = mImageListStatus.Images[ "7"   ];
            mPictureBoxActive.Image              = mImageListStatus.Images[ "0"   ];
            mPictureBoxPassive.Image             = mImageListStatus.Images[ "254" ];
            mPictureBoxFailure.Image             = mImageListStatus.Images[ "3"   ];
            mPictureBoxMaintenanceRequired.Image = mImageListStatus.Images[ "1"   ];
            mPictureBoxNotSupported.Image        = mImageListStatus.Images[ "255" ];
            mPictureBoxOutOfSpec.Image           = mImageListStatus.Images[ "4"   ];
        }

        /// <summary>
        /// Adding the same id twice would throw, so each state appears once; the ids registered
        /// here are the only [Status] values the filter can select.
        /// </summary>
        private void InitStateCheckBoxes()
        {
            mStateCheckBoxes = new Dictionary<UInt16, CheckBox>(mImageListStatus.Images.Count);
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.CheckFunction_0x7, mCheckBoxCheckFunction       );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.Active_0x0,        mCheckBoxActive              );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.Passive_0xFE,      mCheckBoxPassive             );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.Failure_0x3,       mCheckBoxFailure             );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.MainReq_0x1,       mCheckBoxMaintenance         );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.NotSuppOrNoData,   mCheckBoxNotSupported        );
            mStateCheckBoxes.Add( (UInt16) ENUM_DiagnosisStates.OutOfSpec_0x4,     mCheckBoxOutOfSpec           );
            
        }

        #endregion

        #region Definition of public properties
        /// <summary>
        /// Exposes the grid itself, so callers can read or change it directly.
        /// </summary>
        public C1FlexGrid FlexGrid
        {
            get { return mGridDiagnosisState; }
        }
        
        /// <summary>
        /// The column name is stored instead of an index, so the value stays valid when the user
        /// drags columns to new positions.
        /// </summary>
        public string CurrentSortColumnName
        {
            get { 
                    return mCurrentSortColumnName; 
                }

            set { 
                    mCurrentSortColumnName = value; 
                }
        }

        /// <summary>
        /// Resolved by name on each call, so it follows the column's current position; the stored
        /// name must match an existing column.
        /// </summary>
        public int CurrentSortColumnIndex
        {
            get { 
                    return mGridDiagnosisState.Cols[mCurrentSortColumnName].Index; 
                }
        }

        public SortFlags CurrentSortOrder
        {
            get { 
                    return mCurrentSortOrder; 
                }

            set {
                    mCurrentSortOrder = value;
                }
        }

        /// <summary>
        /// Set to true by mGridDiagnosisState_AfterSort; nothing in this control sets it back to
        /// false.
        /// </summary>
        public bool IsSorted { get; set; }
        #endregion

        #region management of grid data source
        /// <summary>
        /// DataMember must be set before AdaptGridLayout, which reads it to hide the last-state box
        /// for the history table, and before SetLanguage writes header texts into the bound
        /// columns. A null view throws at the TableName access. The refresh handler attached here
        /// is removed in IPACTwareControl_Unload.
        /// </summary>
        public void SetDataSource(C1DataView dataView)
        {
            mGridDiagnosisState.DataSource = dataView;
            mGridDiagnosisState.DataMember = dataView.TableName;
            AdaptGridLayout();
            SetLanguage();

            mGridDiagnosisState.AfterDataRefresh += new System.ComponentModel.ListChangedEventHandler(this.mGridDiagnosisState_AfterDataRefresh);
        }

        public void mGridDiagnosisState_AfterDataRefresh(object sender, System.ComponentModel.ListChangedEventArgs e)
        {
            // Runs after every reload of the bound view and keeps the picker defaults in step with
            // the data, unless mUpdateDateTimePickerValues is false.
            RefreshDateTimePickerValues();
        }

        /// <summary>
        /// For each picker, the current Checked state is saved, the ValueChanged handler is
        /// attached only while the default timestamp is assigned, and then it is detached. The
        /// handler restores the saved Checked state, so a picker the user left unchecked stays
        /// unchecked even though its value moves. Detaching straight afterwards keeps the user's
        /// own edits from triggering the restore.
        /// </summary>
        private void RefreshDateTimePickerValues()
        {
            if (mUpdateDateTimePickerValues)
            {
                mLastCheckedStateOfDateTimePickerFrom = mDateTimePickerFrom.Checked;
                mDateTimePickerFrom.ValueChanged += new System.EventHandler(this.DateTimePicker_ValueChanged);
                SetDateTimePickerDefaultValue(mDateTimePickerFrom);
                mDateTimePickerFrom.ValueChanged -= new System.EventHandler(this.DateTimePicker_ValueChanged);

                mLastCheckedStateOfDateTimePickerTo = mDateTimePickerTo.Checked;
                mDateTimePickerTo.ValueChanged += new System.EventHandler(this.DateTimePicker_ValueChanged);
                SetDateTimePickerDefaultValue(mDateTimePickerTo);
                mDateTimePickerTo.ValueChanged -= new System.EventHandler(this.DateTimePicker_ValueChanged);
            }
        }

        /// <summary>
        /// Both pickers are checked first, so the state saved during the refresh is true. Then both
        /// are unchecked and the saved flags set to false. The pickers open disabled but already
        /// hold the oldest and newest timestamps, which their tooltips promise once a box is
        /// ticked.
        /// </summary>
        void ctrlDiagnosisGrid_Load(object sender, EventArgs e)
        {
            mDateTimePickerFrom.Checked = true;
            mDateTimePickerTo.Checked = true;
            
            RefreshDateTimePickerValues();

            mDateTimePickerFrom.Checked = mLastCheckedStateOfDateTimePickerFrom = false;
            mDateTimePickerTo.Checked = mLastCheckedStateOfDateTimePickerTo = false;
        }

        /// <summary>
        /// Writes the saved Checked state back to whichever picker raised the event. The handler
        /// detaches itself around the assignment, so any ValueChanged raised while Checked changes
        /// does not re-enter it.
        /// </summary>
        void DateTimePicker_ValueChanged(object sender, EventArgs e)
        {
            DateTimePicker dtp = sender as DateTimePicker;
            if(dtp != null)
            {
                if(dtp == mDateTimePickerFrom)
                {
                    mDateTimePickerFrom.ValueChanged -= this.DateTimePicker_ValueChanged;
                    mDateTimePickerFrom.Checked = mLastCheckedStateOfDateTimePickerFrom;
                    mDateTimePickerFrom.ValueChanged += this.DateTimePicker_ValueChanged;
                }

                if(dtp == mDateTimePickerTo)
                {
                    mDateTimePickerTo.ValueChanged -= this.DateTimePicker_ValueChanged;
                    mDateTimePickerTo.Checked = mLastCheckedStateOfDateTimePickerTo;
                    mDateTimePickerTo.ValueChanged += this.DateTimePicker_ValueChanged;
                }
            }
        }
        
        /// <summary>
        /// Picks the time bounds from the diagnosis data that matches the bound table, either the
        /// current-state set or the history set; if DataMember names neither table, both bounds
        /// stay at the current time. Only the picker passed in is written: From gets the oldest
        /// timestamp and To the newest. The cast throws if DiagnosisData does not implement
        /// IPACTwareDiagnosisData2.
        /// </summary>
        private void SetDateTimePickerDefaultValue(DateTimePicker dateTimePicker)
        {
            DateTime min = DateTime.Now;
            DateTime max = DateTime.Now;

            IPACTwareDiagnosisData2 diagnosisData = (IPACTwareDiagnosisData2) m_Source.Manager.DiagnosisData;

            if(mGridDiagnosisState.DataMember == "CurrentDiagnosisStateTable")
            {
                min = diagnosisData.OldestTimeStampFromCurrentStateDataSet;
                max = diagnosisData.NewestTimeStampFromCurrentStateDataSet;
            }

            if(mGridDiagnosisState.DataMember == "HistoryDiagnosisStateTable")
            {
                min = diagnosisData.OldestTimeStampFromHistoryStateDataSet;
                max = diagnosisData.NewestTimeStampFromHistoryStateDataSet;
            }

            if(dateTimePicker == mDateTimePickerFrom)
            {
                mDateTimePickerFrom.Value = min;
            }
            
            if(dateTimePicker == mDateTimePickerTo)
            {
                mDateTimePickerTo.Value   = max;
            }
        }
        #endregion

        #region management of grid layout
        /// <summary>
        /// Every column is made draggable, resizable and sortable but read-only, and then the named
        /// columns get their alignment and format. Each named column must exist in the bound table.
        /// A missing one throws, and the catch logs the error and skips every later step, including
        /// hiding ProjectNodeId and installing the header style.
        /// </summary>
        private void AdaptGridLayout()
        {
            try
            {
                for (int i = 0; i < mGridDiagnosisState.Cols.Count; i++)
                {
                    string columnName = mGridDiagnosisState.Cols[i].Name;
                    mGridDiagnosisState.Cols[columnName].AllowDragging = true;
                    mGridDiagnosisState.Cols[columnName].AllowEditing = false;
                    mGridDiagnosisState.Cols[columnName].AllowResizing = true;
                    mGridDiagnosisState.Cols[columnName].AllowSorting = true;
                }

                mGridDiagnosisState.Cols["Timestamp status"].TextAlignFixed = TextAlignEnum.CenterCenter;
                mGridDiagnosisState.Cols["Timestamp status"].TextAlign      = TextAlignEnum.CenterCenter;
                // "G" is the .NET general date pattern with long time.
                mGridDiagnosisState.Cols["Timestamp status"].Format         = "G";
                mGridDiagnosisState.Cols["Timestamp status"].Width          = 120;

                mGridDiagnosisState.Cols["Device tag"].TextAlignFixed = TextAlignEnum.LeftCenter;
                mGridDiagnosisState.Cols["Device tag"].TextAlign = TextAlignEnum.LeftCenter;
                mGridDiagnosisState.Cols["Device tag"].ImageAlign = ImageAlignEnum.LeftCenter;
                
                mGridDiagnosisState.Cols["Status"].TextAlignFixed = TextAlignEnum.CenterCenter;
                mGridDiagnosisState.Cols["Status"].ImageAlign = ImageAlignEnum.CenterCenter;

                // GetProjectNode and RedrawDeviceTag need the node id for their lookups, but it is
                // hidden from view; the header menu also leaves it out, so it cannot be shown
                // again.
                mGridDiagnosisState.Cols["ProjectNodeId"].Visible = false;

                // The show-last-state option is hidden when the history table is bound, but its
                // Checked value is still passed to SetRowFilter.
                if( mGridDiagnosisState.DataMember == "HistoryDiagnosisStateTable" )
                {
                    mCheckBoxShowLastState.Visible = false;
                }

                // Built-in sort glyphs are turned off because mGridDiagnosisState_AfterSort draws
                // its own arrow image in the header cell; the style below right-aligns that image
                // so it sits beside the caption.
                mGridDiagnosisState.ShowSort = false;

                // Inserting the 'titelBarStyle' to display a little picture which indicates the sorting state
                CellStyle cellStyle              = mGridDiagnosisState.Styles.Add("titelBarStyle", mGridDiagnosisState.Styles.Fixed);
                cellStyle.ImageAlign             = ImageAlignEnum.RightCenter;
                mGridDiagnosisState.Rows[0].Style = cellStyle;
            }
            catch (Exception e)
            {
                string errorMessage = String.Format("Error in AdaptGridLayout of '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errorMessage + Environment.NewLine + e.ToString());
            }
        }

        /// <summary>
        /// Header cells keep default drawing, so captions and sort arrows are untouched. For data
        /// cells both helpers are called, and each returns early unless the column is its own, so
        /// only Status and Device tag cells change. Exceptions are logged instead of being thrown
        /// out of the paint path.
        /// </summary>
        private void OnOwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
        {
            try
            {
                if (e.Row != 0)
                {
                    C1FlexGrid flexGrid = sender as C1FlexGrid;
                    if (flexGrid != null)
                    {
                        string columnName = flexGrid.Cols[e.Col].Name;
                        RedrawStatus(columnName, flexGrid, e);
                        RedrawDeviceTag(columnName, flexGrid, e);
                    }
                }
    
            }
            catch (Exception exc)
            {
                String errMsg = String.Format("Error occured in '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
            }
        }

        /// <summary>
        /// Looks up the project node by the row's hidden ProjectNodeId and, when the node's
        /// catalogue object has an icon, gives it to the cell as its image. The text stays, and the
        /// ImageAlign set in AdaptGridLayout puts the icon on the left. Rows without an id or
        /// without a loaded project are drawn unchanged.
        /// </summary>
        private void RedrawDeviceTag(string columnName, C1FlexGrid flexGrid, OwnerDrawCellEventArgs e)
        {
            if (columnName == "Device tag" && flexGrid != null)
            {
                string nodeId = flexGrid[e.Row, "ProjectNodeId"] as String;
                if (!String.IsNullOrEmpty(nodeId) && m_Source != null && m_Source.PWBO != null && m_Source.PWBO.Project() != null)
                {
                    IPACTwareProjectNode projectNode = m_Source.PWBO.Project().GetProjectNode(nodeId);
                    if (projectNode != null && projectNode.CatalogueObject != null && projectNode.CatalogueObject.Icon != null)
                    {
                        // Now draw the tree icon
                        ImageList imageList = new ImageList();
                        // The icon becomes a drawable image by adding it to an image list and
                        // reading it back as entry 0.
                        imageList.Images.Add(projectNode.CatalogueObject.Icon);
                        e.Image = imageList.Images[0];
                    }
                }
            }
        }
        
        /// <summary>
        /// The status text is cleared, so only an icon shows. The cell value's string form is the
        /// image key: a cell holding 3 selects the image keyed "3". A null or empty value falls
        /// back to the key built from NotSuppOrNoData, and a key the list lacks yields no image.
        /// </summary>
        private void RedrawStatus(string columnName, C1FlexGrid flexGrid, OwnerDrawCellEventArgs e)
        {
            if (columnName == "Status" && flexGrid != null)
            {
                // Clears the text in the respective cell
                e.Text = String.Empty;
                if (flexGrid[e.Row, e.Col] != null)
                {
                    string status = (flexGrid[e.Row, e.Col]).ToString();
                    if (!String.IsNullOrEmpty(status))
                    {
                        e.Image = mImageListStatus.Images[status];
                    }
                    else
                    {
                        e.Image = mImageListStatus.Images[Convert.ToString((int)ENUM_DiagnosisStates.NotSuppOrNoData)];
                    }
                }
                else
                {
                    e.Image = mImageListStatus.Images[Convert.ToString((int)ENUM_DiagnosisStates.NotSuppOrNoData)];
                }
            }
        }
        #endregion

        #region Language
        /// <summary>
        /// Returns at once until IPACTwareControl_Initialise has created the helper, which is why
        /// Initialise calls it again. The loop maps indexes 0 to 5 to column names and looks up two
        /// keys per column: HeaderTooltip plus the index for the stored tooltip text, and gridData
        /// plus the index for the header cell. For example, index 1 reads gridData1, falling back
        /// to Timestamp status. Index 6 has no case and is skipped.
        /// </summary>
        private void SetLanguage()
        {
            int index;
            string textToTranslate = "";
            string columnName      = "";

            if (m_Language == null)
            {
                return;
            }
            m_Language.Update();

            SetLanguageForDiagnosisStates();
            SetLanguageForDateTimePickerTooltip();

            for (index = 0; index < m_HeaderToolTip.Length; index++)
            {
                switch(index)
                {
                    case 0:
                        m_HeaderToolTip[index]  = "Serial No";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Serial No";
                        break;
                    
                    case 2:
                        m_HeaderToolTip[index]  = "Device tag";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Device tag";
                        break;

                    case 3:
                        m_HeaderToolTip[index]  = "Address";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Address";
                        break;
                    
                    case 5:
                        m_HeaderToolTip[index]  = "Device type (DTM)";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Device type (DTM)";
                        break;

                    case 4:
                        m_HeaderToolTip[index]  = "Status";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Status";
                       break;

                    case 1:
                        m_HeaderToolTip[index]  = "Timestamp status";
                        textToTranslate         = m_HeaderToolTip[index];
                        columnName              = "Timestamp status";
                        break;

                   default:
                        columnName              = "";
                        break;
                }

                if (columnName != "")
                {
                    m_HeaderToolTip[index]          = m_Language.GetString("HeaderTooltip" + index.ToString(), m_HeaderToolTip[index]);
                    // Writing row 0 by column name sets the visible header text only; the column's
                    // Name, which every other lookup uses, stays the English one.
                    mGridDiagnosisState[0, columnName]  = m_Language.GetString("gridData" + index.ToString(), textToTranslate);
                }
            }
        }

        /// <summary>
        /// Uses the main language directly with module and control keys, with the English sentence
        /// as the fallback. It needs m_Source, which is set whenever m_Language exists, because the
        /// helper is built from it.
        /// </summary>
        private void SetLanguageForDateTimePickerTooltip()
        {
            
            string tooltip = string.Empty;
            string moduleName = "ctrlDiagnosisGrid";

            // From picker
            string controlName = "DateTimePickerFrom";
            string message     = "Enabling the 'From' selection selects the oldest diagnosis timestamp by default";
            tooltip = m_Source.MainLanguage.GetString(moduleName, controlName, message);
            mToolTip.SetToolTip(mDateTimePickerFrom, tooltip);

            // To picker
            controlName = "DateTimePickerTo";
            message = "Enabling the 'To' selection selects the most recent diagnosis timestamp by default";
            tooltip = m_Source.MainLanguage.GetString(moduleName, controlName, message);
            mToolTip.SetToolTip(mDateTimePickerTo, tooltip);
        }

        /// <summary>
        /// Each key falls back to its English constant, so a missing translation still gives
        /// readable state names.
        /// </summary>
        private void SetLanguageForDiagnosisStates()
        {
            m_ActiveText          = m_Language.GetString("ActiveText", CSTATE_ACTIVE);
            m_CheckFunctionText   = m_Language.GetString("CheckFunctionText", CSTATE_CHECK_FUNCTION);
            m_FailureText         = m_Language.GetString("FailureText", CSTATE_FAILURE);
            m_MaintenanceRequiredText = m_Language.GetString("MaintenanceRequiredText", CSTATE_MAINTENANCE_REQUIRED);
            m_NotSupportedText    = m_Language.GetString("NotSupportedText", CSTATE_NOT_SUPPORTED);
            m_OutOfSpecText       = m_Language.GetString("OutOfSpecText", CSTATE_OUT_OF_SPEC);
            m_PassiveText         = m_Language.GetString("PassiveText", CSTATE_PASSIVE);
        }

        /// <summary>
        /// Maps a state id to its translated text; any unknown id gets the not-supported text,
        /// matching the icon fallback in RedrawStatus.
        /// </summary>
        private string GetStateText(int stateValue)
        {
            string stateText = null;
            try
            {
                switch (stateValue)
                {
                    case (int)ENUM_DiagnosisStates.CheckFunction_0x7:
                        stateText = m_CheckFunctionText;
                        break;

                    case (int)ENUM_DiagnosisStates.Active_0x0:
                        stateText = m_ActiveText;
                        break;

                    case (int)ENUM_DiagnosisStates.Passive_0xFE:
                        stateText = m_PassiveText;
                        break;

                    case (int)ENUM_DiagnosisStates.Failure_0x3:
                        stateText = m_FailureText;
                        break;

                    case (int)ENUM_DiagnosisStates.MainReq_0x1:
                        stateText = m_MaintenanceRequiredText;
                        break;

                    case (int)ENUM_DiagnosisStates.NotSuppOrNoData:
                        stateText = m_NotSupportedText;
                        break;

                    case (int)ENUM_DiagnosisStates.OutOfSpec_0x4:
                        stateText = m_OutOfSpecText;
                        break;

                    default:
                        stateText = m_NotSupportedText;
                        break;
                }
            }
            catch (Exception)
            { }

            return stateText;
        }

        #endregion

        #region interface implementation of IPACTwareControl
        /// <summary>
        /// The base call runs first, then the source is kept and cast to AddinBase, so any other
        /// descriptor type throws here. The language helper can only be built once m_Source exists,
        /// and SetLanguage runs again because SetDataSource may already have skipped translation.
        /// Attaching the double-click handler here keeps EditNode from running before m_Source is
        /// set.
        /// </summary>
        public override bool IPACTwareControl_Initialise(IPACTwareControlEvents eventsink, IPACTwareDescriptor srcobj, PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            base.IPACTwareControl_Initialise(eventsink, srcobj, typ, typinfo);
            m_Source = (AddinBase)srcobj;

            m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);
            SetLanguage();

            this.mGridDiagnosisState.BeforeDoubleClick += new BeforeMouseDownEventHandler(this.mGridDiagnosisState_BeforeDoubleClick);
            
            return true;
        }

        public override int IPACTwareControl_Language
        {
            get
            {
                // Reports the main language's LCID when one is available, and the base value
                // otherwise.
                if (m_Source != null && m_Source.MainLanguage != null)
                {
                    return m_Source.MainLanguage.SelectedLCID;
                }

                return base.IPACTwareControl_Language;
            }
            set
            {
                // The new LCID is stored in the base and passed on to the main language, and then
                // all texts are reloaded through SetLanguage.
                modDebug.TraceIn();
                base.IPACTwareControl_Language = value;
                if (m_Source != null && m_Source.MainLanguage != null)
                {
                    m_Source.MainLanguage.SetLanguageLcid(value, false);
                }
                SetLanguage();
                modDebug.TraceOut();
            }
        }

        /// <summary>
        /// Handlers attached in code are removed first, so no paint, focus or refresh event reaches
        /// the control during teardown. ResetFilter must run while m_Source is still set, because
        /// PerformFiltering goes through m_Source.Manager; it resets the table's row filter to the
        /// default selection. Only after that are the source and language dropped and the grid
        /// unbound.
        /// </summary>
        public override bool IPACTwareControl_Unload()
        {
            // disconnect all events
            mGridDiagnosisState.OwnerDrawCell        -= new OwnerDrawCellEventHandler(this.OnOwnerDrawCell);
            mGridDiagnosisState.BeforeDoubleClick    -= new BeforeMouseDownEventHandler(this.mGridDiagnosisState_BeforeDoubleClick);
            mGridDiagnosisState.Enter                -= new System.EventHandler(this.mGridDiagnosisState_Enter);
            mGridDiagnosisState.Leave                -= new System.EventHandler(this.mGridDiagnosisState_Leave);
            mDateTimePickerFrom.ValueChanged         -= new System.EventHandler(this.DateTimePicker_ValueChanged);
            mDateTimePickerTo.ValueChanged           -= new System.EventHandler(this.DateTimePicker_ValueChanged);
            mGridDiagnosisState.AfterDataRefresh     -= new System.ComponentModel.ListChangedEventHandler(this.mGridDiagnosisState_AfterDataRefresh);
            
            ResetFilter();

            m_Source   = null;
            m_Language = null;
            
            mGridDiagnosisState.DataMember = null;
            mGridDiagnosisState.DataSource = null;

            return base.IPACTwareControl_Unload();
        }
        #endregion

        #region filter functionality
        private void mButtonPerformFiltering_Click(object sender, EventArgs e)
        {
            // Picker refresh is turned off first, so the user's From and To values are not
            // overwritten by later data refreshes.
            mUpdateDateTimePickerValues = false;
            PerformFiltering();
        }

        /// <summary>
        /// Passes the bound table name, the combined condition and the last-state flag to the
        /// diagnosis data; an error while building the condition arrives here as null.
        /// </summary>
        private void PerformFiltering()
        {
            string tableName           = mGridDiagnosisState.DataMember;
            string filterConditions    = CollectFilterConditions();
            m_Source.Manager.DiagnosisData.SetRowFilter(tableName, filterConditions, mCheckBoxShowLastState.Checked);
        }

        /// <summary>
        /// Joins up to three bracketed parts with AND, adding the separator only when the builder
        /// already has text and the next part is non-empty; null parts append nothing. For example,
        /// no state box checked, device text ab and only From enabled gives the device-tag LIKE
        /// condition, then AND, then the From comparison. With no part at all the result is empty
        /// text, and on an exception it is null.
        /// </summary>
        private string CollectFilterConditions()
        {
            String filterConditions = null;
            StringBuilder filterAssembler = new StringBuilder();

            try
            {
                
                string statedFilter = GetSelectedStatesConditionText();  
                filterAssembler.Append(statedFilter);

                string deviceFilter = GetDeviceNameConditionText();
                if (filterAssembler.Length > 0 && !string.IsNullOrEmpty(deviceFilter))
                {
                    filterAssembler.Append(" AND ");
                }
                filterAssembler.Append(deviceFilter);

                string timeRangeCondition = GetTimeRangeConditionText();
                if (filterAssembler.Length > 0 && !string.IsNullOrEmpty(timeRangeCondition))
                {
                    filterAssembler.Append(" AND ");
                }
                filterAssembler.Append(timeRangeCondition);

                filterConditions = filterAssembler.ToString();
                
            }
            catch (Exception exc)
            {
                String errMsg = String.Format("Error occured in CollectFilterConditions of '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
                filterConditions = null;
            }
            return filterConditions;
        }

        /// <summary>
        /// Builds one bracketed condition from the enabled pickers. From alone gives a single &gt;=
        /// comparison on [Timestamp status], both pickers give the &gt;= and &lt;= comparisons
        /// joined by AND inside one pair of brackets, and neither gives null. String concatenation
        /// turns each DateTime into text using the current culture's default format.
        /// </summary>
        private string GetTimeRangeConditionText()
        {
            string condition = null;
            try
            {
                if (mDateTimePickerFrom.Checked || mDateTimePickerTo.Checked)
                {
                    StringBuilder filterAssembler = new StringBuilder();
                    if (mDateTimePickerFrom.Checked)
                    {
                        
                        DateTime dateTimeFrom = Convert.ToDateTime(mDateTimePickerFrom.Value, 
                            m_Source.Manager.CurrentStateDataView.DataSet.Locale.DateTimeFormat);

                        // Time stamp from
                        filterAssembler.Append("[Timestamp status]");
                        filterAssembler.Append(" >= '" + dateTimeFrom + "'");
                    }

                    if (mDateTimePickerFrom.Checked && mDateTimePickerTo.Checked)
                    {
                        filterAssembler.Append(" AND ");
                    }

                    if (mDateTimePickerTo.Checked)
                    {
                        DateTime dateTimeTo = Convert.ToDateTime(mDateTimePickerTo.Value, 
                            m_Source.Manager.CurrentStateDataView.DataSet.Locale.DateTimeFormat);                        

                        // Time stamp to
                        filterAssembler.Append("[Timestamp status]");
                        filterAssembler.Append(" <= '" + dateTimeTo + "'");
                    }
                    // The outer brackets keep the two bounds grouped when CollectFilterConditions
                    // joins this part with the others.
                    filterAssembler.Insert(0, "(");
                    filterAssembler.Append(")");
                    condition = filterAssembler.ToString();
                }
            }
            catch (Exception exc)
            {
                String errMsg = String.Format("Error occured in GetTimeRangeConditionText of '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
                condition = null;
            }
            return condition;
        }

        /// <summary>
        /// Returns null when the box is empty or escaping failed. Otherwise it returns a substring
        /// match on Device tag with % on both sides; for example, the text ab gives ([Device tag]
        /// LIKE '%[a][b]%').
        /// </summary>
        private string GetDeviceNameConditionText()
        {
            string condition = null;
            
            try
            {
                if (mTextBoxEnterDeviceName.Text.Length > 0)
                {
                    string text = EscapeEachCharacter(mTextBoxEnterDeviceName.Text);
                    if(!String.IsNullOrEmpty(text))
                    {
                        StringBuilder filterAssembler = new StringBuilder();
                        filterAssembler.Append("[Device tag]");
                        filterAssembler.Append(" LIKE '%" + text + "%'");
                        filterAssembler.Insert(0, "(");
                        filterAssembler.Append(")");
                        condition = filterAssembler.ToString();
                    }  
                }
            }
            catch (Exception exc)
            {
                String errMsg = String.Format("Error occured in GetDeviceNameConditionText of '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
            }
            return condition;
        }

        /// <summary>
        /// Puts every character in its own bracket pair, so LIKE wildcard characters typed by the
        /// user match as plain characters. Example: a'b becomes [a][''][b]. On an exception it
        /// returns null, and the caller then drops the device condition.
        /// </summary>
        private string EscapeEachCharacter(string text)
        {
            string escapedText = "";
            try
            {
                foreach (char ch in text)
                {
                    // quotes must be doubled to stay inside the string literal
                    string part = ch == '\'' ? "''" : ch.ToString();
                    escapedText = escapedText + "[" + part + "]";
                }
            }
            catch (Exception exc)
            {
                String errMsg = "Error in device name search expression!";
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
                escapedText = null;
            }
            return escapedText;
        }

        /// <summary>
        /// Each checked box adds [Status] = id, joined with OR in the dictionary's enumeration
        /// order, and the whole list is bracketed; for example, two checked boxes give ([Status] =
        /// first id OR [Status] = second id). With no box checked it returns null, so the filter
        /// then has no status restriction at all instead of hiding every row.
        /// </summary>
        private string GetSelectedStatesConditionText()
        {
            string condition = null;
            StringBuilder filterAssembler = new StringBuilder();
            int count = 0;
            try
            {
                foreach (UInt16 stateId in mStateCheckBoxes.Keys)
                {
                    CheckBox checkBox = mStateCheckBoxes[stateId];
                    if (checkBox.Checked)
                    {
                        if (count > 0)
                        {
                            filterAssembler.Append(" OR ");
                        }
                        filterAssembler.Append("[Status]");
                        string strState = stateId.ToString();
                        // stateId.ToString() gives the decimal id, so Status is compared as a
                        // number.
                        filterAssembler.Append(" = " + strState);
                        count++;
                    }
                }
                if (filterAssembler.Length > 0)
                {
                    filterAssembler.Insert(0, "(");
                    filterAssembler.Append(")");
                    condition = filterAssembler.ToString();
                }
            }
            catch (Exception exc)
            {
                String errMsg = String.Format("Error occured in GetSelectedStates of '{0}':", GetType().FullName);
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + exc.ToString());
                condition = null;
            }
            return condition;
        }
        #endregion

        #region mouse events
        private void mGridDiagnosisState_BeforeDoubleClick(object sender, BeforeMouseDownEventArgs e)
        {
	        // Only left double-clicks on a data row act. mLastClickedRow comes from the MouseDown
	        // that came before the double click, so header and empty-area clicks (row 0 or below)
	        // do nothing. BeginInvoke posts EditNode to the message queue, so it runs after the
	        // grid has finished handling the mouse event.
	        if (e.Button == MouseButtons.Left)
	        {
                if(mLastClickedRow > 0)
                {
                    EditNodeDelegate editDelegate = new EditNodeDelegate(EditNode);
                    object[] arg = new object[] { mLastClickedRow };
                    BeginInvoke(editDelegate, arg);  // Can't work with Invoke()
                }
	        }
        }
        
        /// <summary>
        /// Opens the properties view of the row's project node through the UI kernel; rows without
        /// a resolvable node are ignored.
        /// </summary>
        private void EditNode(int row)
        {
            IPACTwareProjectNode projectNode = GetProjectNode(row);
            if( projectNode != null )
            {
                ((IPACTwareUIKernelAction)m_Source.PwuiKernel).DoProjectNodeAction(projectNode, PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES, "");
            }
        }
        
        /// <summary>
        /// Chooses the tooltip from the cell under the mouse. A header shows the column caption;
        /// Status shows the node's own state text, or the translated state name when that is empty,
        /// followed by a dash and the timestamp; Device tag shows nothing; any other data column
        /// shows the row's device type. The tooltip is only reassigned when the text differs. Any
        /// exception, such as a row hit outside the columns, is swallowed and leaves the old
        /// tooltip.
        /// </summary>
        private void mGridDiagnosisState_MouseMove(object sender, MouseEventArgs e)
        {
            try
	        {
                HitTestInfo hti = mGridDiagnosisState.HitTest(new Point(e.X, e.Y));

                string tooltip;
                if(hti.Row == 0 && hti.Column > -1 )
                {
                    tooltip = mGridDiagnosisState.Cols[hti.Column].Caption;
                }
                else if(hti.Row > 0)
                {
                    string columnName = mGridDiagnosisState.Cols[hti.Column].Name;
                    if( columnName != "Device tag" && columnName != "Status" )
                    {
                        // The cast needs the DTM column to hold a string or null; any other type
                        // throws and is swallowed below.
                        tooltip = (string)mGridDiagnosisState[hti.Row, "Device type (DTM)"];
                    }
                    else if ( columnName == "Status" )
                    {
                        // Convert.ToInt32 turns a null status into 0, which is then looked up like
                        // any other value.
                        int stateValue    = Convert.ToInt32(mGridDiagnosisState[hti.Row, "Status"]);
                        string stateText  = GetStateDetailedText(hti.Row);
                        if (string.IsNullOrEmpty(stateText))
                        {
                            stateText = GetStateText(stateValue);
                        }
                        string timeStamp  = Convert.ToString(mGridDiagnosisState[hti.Row, "Timestamp status"]);

                        if(string.IsNullOrEmpty(timeStamp))
                        {
                            tooltip = stateText;
                        }
                        else
                        {
                            tooltip = stateText + " - " + timeStamp;
                        }
                    }
                    else
                    {
                        tooltip = "";
                    }
                }
                else
                {
                    tooltip = "";
                }

                if (mToolTip.GetToolTip(mGridDiagnosisState) != tooltip)
                {
                    mToolTip.SetToolTip(mGridDiagnosisState, tooltip);
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Reads the state text the project node itself reports; the result is empty when the row
        /// has no resolvable node, and the caller then falls back to GetStateText. The node must
        /// implement IPACTwareProjectNodeDiagnosis, or the cast throws.
        /// </summary>
        private string GetStateDetailedText(int row)
        {
            string stateText = string.Empty;
            IPACTwareProjectNode projectNode = GetProjectNode(row);
            if (projectNode != null)
            {
                stateText = ((IPACTwareProjectNodeDiagnosis)projectNode).StateText;
            }                
            return stateText;
        }

        /// <summary>
        /// Finds the hovered box's state id by a linear search of mStateCheckBoxes and shows that
        /// state's translated name. The direct cast expects a CheckBox sender; anything else throws
        /// and is swallowed.
        /// </summary>
        private void OnStateCheckBoxesMouseHover(object sender, EventArgs e)
        {
            try
            {
                CheckBox checkBox = (CheckBox)sender;
                foreach (UInt16 stateId in mStateCheckBoxes.Keys)
                {
                    CheckBox cb = mStateCheckBoxes[stateId];
                    if (cb == checkBox)
                    {
                        string stateText    = GetStateText(stateId);
                        mToolTip.SetToolTip(checkBox, stateText);
                        break;
                    }
                }
            }
            catch (Exception )
            {
            }
        }

        /// <summary>
        /// Uses the same search as the check-box handler, but over the picture-box map, so an icon
        /// and the box below it show the same name.
        /// </summary>
        private void OnStatePictureBoxesMouseHover(object sender, EventArgs e)
        {
            try
            {
                PictureBox pictureBox = (PictureBox)sender;
                foreach (UInt16 stateId in mStatePictureBoxes.Keys)
                {
                    PictureBox pb = mStatePictureBoxes[stateId];
                    if (pb == pictureBox)
                    {
                        string stateText    = GetStateText(stateId);
                        mToolTip.SetToolTip(pictureBox, stateText);
                        break;
                    }
                }
            }
            catch (Exception )
            {
            }
        }

        private void mButtonResetFilter_Click(object sender, EventArgs e)
        {
            ResetFilter();            
        }

        /// <summary>
        /// Restores the default filter: every state checked, no device text, last-state off and
        /// both date limits off. Picker refresh is turned back on before filtering, so the next
        /// data refresh moves the picker values to the table's range again. IPACTwareControl_Unload
        /// also calls this.
        /// </summary>
        public void ResetFilter()
        {
            foreach (CheckBox stateCheckBox in mStateCheckBoxes.Values)
            {
                stateCheckBox.Checked = true;
            }
            mTextBoxEnterDeviceName.Clear();
            mCheckBoxShowLastState.Checked = false;
            mDateTimePickerFrom.Checked = false;
            mDateTimePickerTo.Checked = false;

            mUpdateDateTimePickerValues = true;
            PerformFiltering();
        }

        /// <summary>
        /// Takes a snapshot of the filter controls for SetFilterSettings; only the pickers' Checked
        /// flags are kept, not their date values.
        /// </summary>
        public FilterSettings GetCurrentFilterSettings()
        {
            FilterSettings filterSettings = new FilterSettings();
            filterSettings.DeviceName = mTextBoxEnterDeviceName.Text;
            filterSettings.ShowLastState = mCheckBoxShowLastState.Checked;
            filterSettings.DateTimePickerFromChecked = mDateTimePickerFrom.Checked;
            filterSettings.DateTimePickerToChecked = mDateTimePickerTo.Checked;

            filterSettings.StateActiveChecked = mCheckBoxActive.Checked;
            filterSettings.StatePassiveChecked = mCheckBoxPassive.Checked;
            filterSettings.StateCheckFunctionChecked = mCheckBoxCheckFunction.Checked;
            filterSettings.StateOutOfSpecChecked = mCheckBoxOutOfSpec.Checked;
            filterSettings.StateMaintenanceChecked = mCheckBoxMaintenance.Checked;
            filterSettings.StateFailureChecked = mCheckBoxFailure.Checked;
            filterSettings.StateNotSupportedChecked = mCheckBoxNotSupported.Checked;

            return filterSettings;
        }

        private void mCheckBoxActive_CheckedChanged(object sender, EventArgs e)
        {
            
        }

        private void mPictureBoxOutOfSpec_Click(object sender, EventArgs e)
        {

        }
        #endregion

        #region Right click actions
        /// <summary>
        /// A right click on the header opens the column chooser, and on a data row the device menu;
        /// a left click selects the row's node or clears the selection. The hit row is stored for
        /// any button, so the double-click handler sees the row of the latest press. A right click
        /// on a row does not change the selection here.
        /// </summary>
        private void mGridDiagnosisState_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                HitTestInfo hti = mGridDiagnosisState.HitTest(new Point(e.X, e.Y));
                if(e.Button == MouseButtons.Right)
                {
                    if (hti.Row == 0)
                    {
                        ShowTitleBarContextMenu(e);
                        
                    }
                    else if(hti.Row > 0)
                    {
                        ShowProjectNodeDeviceContextMenu(hti);
                    }
                }
                if(e.Button == MouseButtons.Left)
                {
                    SelectProjectNode(hti);
                }
                mLastClickedRow = hti.Row;
            }
            catch (Exception exc)
            {
                GlobalVariables.PWErrorHandler.Add(this, exc.ToString());
            }
        }

        /// <summary>
        /// Rows from FIRST_ROW_NODE on select their node if it resolves, otherwise the selection
        /// stays as it was; header or empty-area clicks clear the selection.
        /// </summary>
        private void SelectProjectNode(HitTestInfo hti)
        {
            if (hti.Row >= FIRST_ROW_NODE)
            {
                IPACTwareProjectNode projectNode = GetProjectNode(hti.Row);
                if (projectNode != null)
                {
                    m_Source.PWBO.SelectedProjectNode = projectNode;
                }
            }
            else
            {
                // Header fields clicked
                m_Source.PWBO.SelectedProjectNode = null;
            }
        }

        /// <summary>
        /// Lists one checkable item for each named column that has a caption, skipping
        /// ProjectNodeId. The check mark mirrors current visibility, and the Tag carries the column
        /// name for mnHeaderColumn_Click.
        /// </summary>
        private void ShowTitleBarContextMenu(MouseEventArgs e)
        {
            ContextMenu titleBarMenu = new ContextMenu();
            {
                for (int index = 0; index < mGridDiagnosisState.Cols.Count; index++)
                {
                    string columnName = mGridDiagnosisState.Cols[index].Name;
                    if (!String.IsNullOrEmpty(columnName) && columnName != "ProjectNodeId")
                    {
                        string columnHeaderText = mGridDiagnosisState.Cols[columnName].Caption;
                        if (!String.IsNullOrEmpty(columnHeaderText))
                        {
                            MenuItem menuItem = new MenuItem(columnHeaderText);
                            menuItem.Checked = mGridDiagnosisState.Cols[columnName].Visible;
                            menuItem.Click += new EventHandler(mnHeaderColumn_Click);
                            menuItem.Tag = columnName; // Identification of the respective column
                            titleBarMenu.MenuItems.Add(menuItem);
                        }
                    }
                }
            }
            titleBarMenu.Show(mGridDiagnosisState, new Point(e.X, e.Y));
        }

        /// <summary>
        /// Asks the UI kernel to show its device menu for the row's node; nothing happens without a
        /// node or a kernel.
        /// </summary>
        private void ShowProjectNodeDeviceContextMenu(HitTestInfo hti)
        {
            IPACTwareProjectNode projectNode = GetProjectNode(hti.Row);
            if (projectNode != null && m_Source != null && m_Source.PwuiKernel != null)
            {
                m_Source.PwuiKernel.ShowDeviceMenu(projectNode);
            }
        }

        /// <summary>
        /// Resolves a grid row to its project node through the hidden ProjectNodeId column. It
        /// returns null when the id is empty or the source, business object or project is missing,
        /// so callers only need a null check.
        /// </summary>
        private IPACTwareProjectNode GetProjectNode(int row)
        {
            IPACTwareProjectNode projectNode = null;
            if (mGridDiagnosisState != null)
            {
                string projectNodeId = mGridDiagnosisState[row, "ProjectNodeId"] as String;
                if (!String.IsNullOrEmpty(projectNodeId) && m_Source != null && m_Source.PWBO != null && m_Source.PWBO.Project() != null)
                {
                    projectNode = m_Source.PWBO.Project().GetProjectNode(projectNodeId);
                }
            }
            return projectNode;
        }

        /// <summary>
        /// Flips the visibility of the column named in the item's Tag; an empty tag leaves the grid
        /// unchanged, and errors are logged.
        /// </summary>
        private void mnHeaderColumn_Click(object sender, EventArgs e)
        {
            try
            {
                MenuItem menuItem = (MenuItem)sender;
                string columnName = menuItem.Tag as string;
                if (!String.IsNullOrEmpty(columnName))
                {
                    Column column = mGridDiagnosisState.Cols[columnName];
                    if (column != null)
                    {
                        column.Visible = !column.Visible;
                    }
                }
            }
            catch (Exception exc)
            {
                GlobalVariables.PWErrorHandler.Add(this, exc.ToString());
            }
        }

        /// <summary>
        /// Clears the arrow from the previously sorted column, records the new column and order,
        /// marks the grid as sorted, and switches sorting back to single column, undoing the
        /// MultiColumn setting made in BeforeSort. The arrow glyph matching the order is then
        /// placed in the new column's header cell, where titelBarStyle aligns it to the right.
        /// </summary>
        private void mGridDiagnosisState_AfterSort(object sender, SortColEventArgs e)
        {
            C1FlexGrid flexGrid = sender as C1FlexGrid;
            if (flexGrid != null)
            {
                Column column = flexGrid.Cols[e.Col];
                if (column != null)
                {
                    RemoveGlyphFromPreviousSortColumn(mCurrentSortColumnName);
                     
                    mCurrentSortColumnName = column.Name;
                    mCurrentSortOrder      = e.Order;
                    IsSorted               = true;

                    flexGrid.AllowSorting = AllowSortingEnum.SingleColumn;

                    GlyphEnum glyph = GlyphEnum.Ascending;
                    if (e.Order == SortFlags.Descending)
                    {
                        glyph = GlyphEnum.Descending;
                    }

                    // Inserts an arrow in the header bar
                    mGridDiagnosisState.SetCellImage(0, column.Index, mGridDiagnosisState.Glyphs[glyph]);
                }
            }
        }

        /// <summary>
        /// Looks the old column up by name, so its current index is used even after columns were
        /// dragged.
        /// </summary>
        private void RemoveGlyphFromPreviousSortColumn(string previousSortColumnName)
        {
            if (!String.IsNullOrEmpty(previousSortColumnName))
            {
                mGridDiagnosisState.SetCellImage(0, mGridDiagnosisState.Cols[previousSortColumnName].Index, null);
            }
        }

        /// <summary>
        /// Only a Timestamp status sort is changed. Both it and Serial No get the requested
        /// direction, and the grid sorts by both with UseColSort, timestamp first, so rows with
        /// equal timestamps come out ordered by Serial No in the same direction. Other columns sort
        /// in the grid's default way.
        /// </summary>
        private void mGridDiagnosisState_BeforeSort(object sender, SortColEventArgs e)
        {
            C1FlexGrid flexGrid = sender as C1FlexGrid;
            if (flexGrid != null)
            {
                Column column = flexGrid.Cols[e.Col];
                if (column != null && column.Name == "Timestamp status") // the only column we want to sort by user
                {
                    flexGrid.AllowSorting = AllowSortingEnum.MultiColumn;
                    column.Sort = e.Order;

                    Column colToBeSortedToo = flexGrid.Cols["Serial No"];
                    colToBeSortedToo.Sort   = e.Order;

                    flexGrid.Sort(SortFlags.UseColSort, e.Col, colToBeSortedToo.Index);
                }
            }
        }

        #endregion

        /// <summary>
        /// Applies a snapshot from GetCurrentFilterSettings and filters at once; null is ignored.
        /// Only the pickers' Checked flags are restored, so the limits use whatever values the
        /// pickers hold now. Picker refresh is not touched here and stays in the mode the last
        /// Perform or Reset left.
        /// </summary>
        public void SetFilterSettings(FilterSettings filterSettings)
        {
            if (filterSettings != null)
            {
                mTextBoxEnterDeviceName.Text = filterSettings.DeviceName;
                mCheckBoxShowLastState.Checked = filterSettings.ShowLastState;

                mCheckBoxPassive.Checked = filterSettings.StatePassiveChecked;
                mCheckBoxActive.Checked = filterSettings.StateActiveChecked;
                mCheckBoxCheckFunction.Checked = filterSettings.StateCheckFunctionChecked;
                mCheckBoxFailure.Checked = filterSettings.StateFailureChecked;

                mCheckBoxMaintenance.Checked = filterSettings.StateMaintenanceChecked;
                mCheckBoxNotSupported.Checked = filterSettings.StateNotSupportedChecked;
                mCheckBoxOutOfSpec.Checked = filterSettings.StateOutOfSpecChecked;

                mDateTimePickerTo.Checked = filterSettings.DateTimePickerToChecked;
                mDateTimePickerFrom.Checked = filterSettings.DateTimePickerFromChecked;
                PerformFiltering();
            }
        }
    }
}
