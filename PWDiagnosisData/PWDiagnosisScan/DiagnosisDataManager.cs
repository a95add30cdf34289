/*
 * Collects live diagnosis state changes into one C1 data set and loads exported CSV files into a
 * second, history data set, each exposed through a view registered by table name. Kernel update
 * events may arrive on any thread, so OnDiagnosisUpdate queues UpdateDataSet on the GUI thread.
 * Under mProtect, UpdateDataSet appends a row only when a node's status differs from the last one
 * recorded for that node, numbering rows, tracking oldest and newest timestamps and the latest row
 * per node, then reapplying the user's last filter. SetRowFilter can narrow a view to those latest
 * rows. Export writes the current table, and import reads that column layout back.
 */
namespace PWDiagnosisData.PWDiagnosisScan
{
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Collections.Generic;
    using System.Threading;
    using System.Windows.Forms;
    using C1.Data;
    using PWUtil4;
    using PWID;
    using System.IO;
    using System.Text;

    /// <summary>
    /// Delegate for creating the entries in the current state data set
    /// </summary>
    internal delegate void UpdateDataSetDelegate(C1.Data.C1DataSet dataSet, IPACTwareProjectNodeDiagnosis diagnosisNode);

    /// <summary>
    /// Working class behind PWDiagnosisData.
    /// </summary>
    public class DiagnosisDataManager : ctrlPWBase
    {
        #region Member-Variablen

        // Controlling:
        private IPACTwareDiagnosis mPWBO = null;
        /// <summary>
        /// Lock shared by ExportToCsv, Clear and UpdateDataSet, so rows are not added or cleared
        /// while another of these runs; SetRowFilter does not take it, and ImportFromCsv takes it
        /// only briefly through Clear.
        /// </summary>
        private object mProtect = new object();
        /// <summary>
        /// Last serial number assigned; UpdateDataSet increments it before use, so after
        /// construction or after clearing the current table the first row gets 1, the next 2, and
        /// so on.
        /// </summary>
        private int mCountSerialNo;

        // CurrentStateDataSet and CurrentStateDataView members
        private C1DataSet mCurrentStateDataSet;
        /// <summary>
        /// View on CurrentDiagnosisStateTable; its table name is the key under which it is
        /// registered in mDataViews.
        /// </summary>
        private C1DataView mCurrentStateDataView;
        /// <summary>
        /// The schema definitions are loaded from the component's resources in InitializeComponent
        /// and supply the table layouts both data sets use.
        /// </summary>
        private C1SchemaDef mCurrentStateSchemaDef;

        //Control To Access GUI Thread
        private Control mControlToAccessGuiThread = null;

        // HistoryStateDataSet and HistoryStateDataView members
        private C1DataSet mHistoryStateDataSet;
        /// <summary>
        /// View on HistoryDiagnosisStateTable, which is filled only by ImportFromCsv.
        /// </summary>
        private C1DataView mHistoryStateDataView;
        private C1SchemaDef mHistoryStateSchemaDef;

        // Invoking the QuaneVel GUI thread
        private IPACTwareGUIThreadInvoker mGuiThreadInvoker = null;

        // Remember last state for each project node:
        private Dictionary<string, C1DataRow> mLastDiagnosisStates = new Dictionary<string, C1DataRow>();

        // Dataviews:
        private Dictionary<string, C1DataView> mDataViews = new Dictionary<string, C1DataView>();

        // Remember last filter string (to use it for realtime mode):
        private FilterSettings mLastFilterSettings = null;

        //Variables to save oldest and newest time stamp from current state and from csv file
        private C1DataRow mOldestDiagnosisState;
        /// <summary>
        /// These four hold rows rather than times: the timestamp properties read "Timestamp status"
        /// from them on demand, and Clear resets the pair belonging to the table being cleared.
        /// </summary>
        private C1DataRow mNewestDiagnosisState;
        /// <summary>
        /// The CSV pair is set only by ImportFromCsv and reset when the history table is cleared.
        /// </summary>
        private C1DataRow mOldestDiagnosisStateFromCsv;
        private C1DataRow mNewestDiagnosisStateFromCsv;
        #endregion

        #region Konstruktoren

        /// <summary>
        /// Builds the data sets, views and schema definitions; the parameterized constructor chains
        /// here first, so these objects exist before its try block touches them.
        /// </summary>
        public DiagnosisDataManager()
        {
            InitializeComponent();
        }

        public DiagnosisDataManager(IPACTwareDiagnosis pwbo, IPACTwareGUIThreadInvoker guiThreadInvoker)
            : this()
        {
            try
            {
                this.mPWBO = pwbo;
                this.mGuiThreadInvoker = guiThreadInvoker;
                // A null pwbo throws here inside the try and is reported; the locale and view
                // registration below are then skipped, so GetDataView and Clear find no table.
                this.mPWBO.OnDiagnosisUpdate += new OnDiagnosisUpdateEventHandler(this.OnDiagnosisUpdate);

                // InitializeComponent sets an invariant culture; this replaces it, for both the
                // data set and its table, with a culture built from the current thread culture's
                // name.
                mCurrentStateDataSet.Locale = new System.Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.Name);
                mCurrentStateDataSet.Tables["CurrentDiagnosisStateTable"].Locale = mCurrentStateDataSet.Locale;
                // Registering each view under its table name lets SetRowFilter, Clear and
                // GetDataView find it by the strings "CurrentDiagnosisStateTable" and
                // "HistoryDiagnosisStateTable"; a duplicate name would make Add throw.
                this.mDataViews.Add(mCurrentStateDataView.TableName, mCurrentStateDataView);

                mHistoryStateDataSet.Locale = new System.Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.Name);
                mHistoryStateDataSet.Tables["HistoryDiagnosisStateTable"].Locale = mHistoryStateDataSet.Locale;
                this.mDataViews.Add(mHistoryStateDataView.TableName, mHistoryStateDataView);

            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in constructor of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + e.ToString());
            }
        }

        #endregion

        #region Interface
        /// <summary>
        /// Sets the control for accessing the main thread.
        /// </summary>
        public Control ControlToAccessGuiThread
        {
            set
            {
                this.mControlToAccessGuiThread = value;
            }
        }

        /// <summary>
        /// Retrieves the DataView of the current state diagnosis DataSet.
        /// </summary>
        public C1DataView CurrentStateDataView
        {
            get
            {
                return mCurrentStateDataView;
            }
        }

        /// <summary>
        /// Retrieves the DataView of the history state diagnosis DataSet.
        /// </summary>
        public C1DataView HistoryStateDataView
        {
            get
            {
                return mHistoryStateDataView;
            }
        }

        /// <summary>
        /// Returns timestamp from oldest diagnosis state
        /// </summary>
        public DateTime OldestDiagnosisStateTimeStamp
        {
            get
            {
                // With no row remembered or a null timestamp, the current time is returned, so an
                // empty table reports a span of about zero length ending now.
                if (mOldestDiagnosisState != null && !mOldestDiagnosisState.IsNull("Timestamp status"))
                {
                    return (DateTime)mOldestDiagnosisState["Timestamp status"];
                }
                return DateTime.Now;
            }
        }

        /// <summary>
        /// Returns timestamp from newest diagnosis state
        /// </summary>
        public DateTime NewestDiagnosisStateTimeStamp
        {
            get
            {
                if (mNewestDiagnosisState != null && !mNewestDiagnosisState.IsNull("Timestamp status"))
                {
                    return (DateTime)mNewestDiagnosisState["Timestamp status"];
                }
                return DateTime.Now;
            }
        }
        /// <summary>
        /// Returns timestamp from oldest diagnosis state read from file
        /// </summary>
        public DateTime OldestDiagnosisStateFromCsv
        {
            get
            {
                // Same fallback as for the live rows: no imported row, or a null timestamp, yields
                // the current time.
                if (mOldestDiagnosisStateFromCsv != null && !mOldestDiagnosisStateFromCsv.IsNull("Timestamp status"))
                {
                    return (DateTime)mOldestDiagnosisStateFromCsv["Timestamp status"];
                }
                return DateTime.Now;
            }
        }

        /// <summary>
        /// Returns timestamp from newest diagnosis state read from file
        /// </summary>
        public DateTime NewestDiagnosisStateFromCsv
        {
            get
            {
                if (mNewestDiagnosisStateFromCsv != null && !mNewestDiagnosisStateFromCsv.IsNull("Timestamp status"))
                {
                    return (DateTime)mNewestDiagnosisStateFromCsv["Timestamp status"];
                }
                return DateTime.Now;
            }
        }

        #endregion

        #region Internal


        /// <summary>
        /// Disable gui thread access:
        /// </summary>
        internal void DisableGuiThreadAccess()
        {
            this.mControlToAccessGuiThread = null;
        }

        /// <summary>
        /// Update current row filter with last used filter string.
        /// </summary>
        private void UpdateRowFilter(string tableName, FilterSettings lastFilterSettings)
        {
            // Does nothing until SetRowFilter has been called at least once, leaving the view
            // unfiltered.
            if (lastFilterSettings != null)
            {
                // Reapplies the user's original condition, so the last-state clause is rebuilt
                // from the serial numbers as they are now, including the row just added.
                SetRowFilter(tableName, lastFilterSettings.ConditionText, lastFilterSettings.ShowOnlyLastState);
            }
        }

        /// <summary>
        /// Set a new row filter.
        /// </summary>
        /// <param name="tableName">Name of table to set filter for.</param>
        /// <param name="conditionText">Filter expression to use.</param>
        internal bool SetRowFilter(string tableName, string conditionText, bool showOnlyLastState)
        {
            bool RetVal = false;

            try
            {
                // Remember condition text:
                this.mLastFilterSettings = new FilterSettings() { ConditionText = conditionText, ShowOnlyLastState = showOnlyLastState };

                // Get data view:
                C1DataView dataview = GetDataView(tableName);
                C1DataTable table = dataview.DataTable;
                string additionalFilter = "";

                // Apply filter for "only last" state:
                if (showOnlyLastState)
                {
                    // Example: condition "[Status] = 2" with latest rows numbered 5 and 9 gives
                    // "[Status] = 2 AND ([Serial No] = 5 OR [Serial No] = 9)". The serial numbers
                    // come from the live-state cache whatever tableName is.
                    additionalFilter = GetLastStateConditionText(table);

                    // With no remembered latest rows the clause is empty and the user's condition
                    // is used alone.
                    if (!String.IsNullOrEmpty(additionalFilter))
                    {
                        if (String.IsNullOrEmpty(conditionText))
                        {
                            conditionText = additionalFilter;
                        }
                        else
                        {
                            conditionText = conditionText + " AND " + additionalFilter;
                        }
                    }
                }

                // A null condition with no last-state clause becomes empty, which removes any
                // previous filter from the view.
                if (conditionText == null)
                {
                    conditionText = "";
                }

                dataview.RowFilter = conditionText;
                RetVal = true;

            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in SetRowFilter of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + e.ToString());
                RetVal = false;
            }

            return RetVal;
        }

        /// <summary>
        /// Export all diagnosis states to a CSV file.
        /// </summary>
        internal void ExportToCsv(string fullFileName, bool includeHeaderRow)
        {
            // Holding the lock keeps UpdateDataSet from appending rows to the table while it is
            // being enumerated and written.
            lock (mProtect)
            {
                StreamWriter writer = null;

                try
                {
                    // The StreamWriter constructor overwrites an existing file at this path.
                    using (writer = new StreamWriter(fullFileName))
                    {
                        string delimiter, separator;
                        StringBuilder stringBuilderForCsvConversion;

                        delimiter = "";
                        separator = ",";
                        stringBuilderForCsvConversion = new System.Text.StringBuilder();

                        // Include header row:
                        if (includeHeaderRow)
                        {
                            // Header names are written unquoted and comma-separated in field
                            // order; ImportFromCsv skips any line containing "Serial No", so this
                            // header is not read back as data.
                            foreach (DataField field in mCurrentStateDataSet.Tables["CurrentDiagnosisStateTable"].Fields)
                            {
                                stringBuilderForCsvConversion.Append(delimiter).Append(field.Name);
                                delimiter = separator;
                            }

                            writer.WriteLine(stringBuilderForCsvConversion.ToString());

                        }

                        // Write all rows:
                        foreach (C1DataRow row in mCurrentStateDataSet.Tables["CurrentDiagnosisStateTable"].Rows)
                        {
                            // Reset per row so the first field of each line gets no leading comma.
                            delimiter = "";
                            stringBuilderForCsvConversion = new System.Text.StringBuilder();

                            foreach (DataField field in mCurrentStateDataSet.Tables["CurrentDiagnosisStateTable"].Fields)
                            {
                                // Values are written by ToString in the current culture, quoted
                                // ("" inside), so a value holding a comma stays in its column.
                                stringBuilderForCsvConversion.Append(delimiter).Append('"').Append(Convert.ToString(row[field.Name]).Replace("\"", "\"\"")).Append('"');
                                // Example: a value a"b is written as "a""b", and a row holding 1
                                // and x,y becomes "1","x,y".
                                delimiter = separator;
                            }

                            writer.WriteLine(stringBuilderForCsvConversion.ToString());
                        }

                        // Finally close file:
                        writer.Close();
                    }
                }
                catch (IOException e)
                {
                    // File errors are reported by message only; any other exception is reported
                    // with its full text, and neither is rethrown to the caller.
                    GlobalVariables.PWErrorHandler.Add(this, e.Message);
                }
                catch (Exception e)
                {
                    string errMsg = String.Format(
                        "Error while trying to export diagnosis data to file");

                    GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + e.ToString());
                }
                finally
                {
                    if (writer != null)
                    {
                        writer.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Import all diagnosis states from a CSV file.
        /// </summary>
        internal void ImportFromCsv(string fullFileName)
        {
            StreamReader reader = null;

            char[] separator = new char[] { ',' };

            try
            {
                // The history table and its oldest and newest markers are emptied before the file
                // is opened, so a file that fails to open leaves the history empty rather than
                // unchanged.
                this.Clear(this.mHistoryStateDataView.TableName);

                using (reader = new StreamReader(fullFileName))
                {
                    string inputLine;
                    string[] row;
                    C1DataRow newRow;

                    // Reading stops at end of file or at the first empty line; lines after an
                    // empty line are not imported.
                    while ((inputLine = reader.ReadLine()) != null && inputLine != "")
                    {
                        // Skips the header written by ExportToCsv, and also any data line that
                        // contains the same text.
                        if(inputLine.Contains("Serial No") == false)
                        {
                            // The pattern splits only on commas followed by an even number of
                            // quote characters up to the end of the line, which are the commas
                            // outside quoted fields: "1","x,y" yields "1" and "x,y" with their
                            // quotes still on.
                            row = System.Text.RegularExpressions.Regex.Split(inputLine, ",(?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)");
                            // Quoted fields lose their outer quotes and doubled quotes collapse,
                            // reversing the export: "a""b" becomes a"b. Unquoted fields are kept
                            // as they are.
                            for (int i = 0; i < row.Length; i++) if (row[i].StartsWith("\"")) row[i] = row[i].Substring(1, row[i].Length - 2).Replace("\"\"", "\"");

                            // If a conversion below throws, the catch reports it and the remaining
                            // lines of the file are not read.
                            newRow = this.mHistoryStateDataSet.TableViews["HistoryDiagnosisStateTable"].AddNew();
                            // Column positions are fixed: 0 serial, 1 timestamp, 2 device tag, 3
                            // address, 4 status, 5 device type, 6 project node id. A line with
                            // fewer than seven fields throws. Numbers and dates are parsed with
                            // the current culture.
                            newRow["Serial No"] = System.Convert.ToInt32(row[0]);
                            newRow["Status"] = System.Convert.ToInt16(row[4]);
                            // The timestamp must be set before the two calls below, since they
                            // cast this field to DateTime.
                            newRow["Timestamp status"] = System.Convert.ToDateTime(row[1]);
                            // Save oldest and newest time stamp from history state (before the next values refresh the grid and its time pickers)
                            RememberOldestTimeStamp(newRow, ref this.mOldestDiagnosisStateFromCsv);
                            RememberNewestTimeStamp(newRow, ref this.mNewestDiagnosisStateFromCsv);
                            newRow["Address"] = row[3];
                            newRow["Device tag"] = row[2];
                            newRow["Device type (DTM)"] = row[5];
                            newRow["ProjectNodeId"] = row[6];
                        }
                    }
                }
            }
            catch (IOException e)
            {
                GlobalVariables.PWErrorHandler.Add(this, e.Message);
            }
            catch (Exception e)
            {
                string errMsg = String.Format("Error while trying to import diagnosis data from file");
                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + e.ToString());
            }
            finally
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }
        }

        /// <summary>
        /// Clears the data set.
        /// </summary>
        internal void Clear(string tableName)
        {
            // Same lock as export and UpdateDataSet, so clearing cannot interleave with appending
            // or writing rows.
            lock (mProtect)
            {
                // A table name that was not registered is ignored without any report.
                if (this.mDataViews.ContainsKey(tableName))
                {
                    // Clears the whole data set behind the view, not only the named table.
                    this.mDataViews[tableName].DataSet.Clear();

                    // Clear LastStateCache if all datas are cleared:
                    if (tableName == "CurrentDiagnosisStateTable")
                    {
                        // Resetting the cache and the counter makes numbering restart at 1 and
                        // empties the last-state clause used by SetRowFilter.
                        this.mLastDiagnosisStates.Clear();
                        this.mCountSerialNo = 0;
                        this.mOldestDiagnosisState = null;
                        this.mNewestDiagnosisState = null;
                    }

                    if (tableName == "HistoryDiagnosisStateTable")
                    {
                        this.mOldestDiagnosisStateFromCsv = null;
                        this.mNewestDiagnosisStateFromCsv = null;
                    }
                }
            }
        }

        /// <summary>
        /// Returns a filter expression that will filter dataview to display last states only.
        /// </summary>
        private string GetLastStateConditionText(C1DataTable table)
        {
            // Returns an empty string on an empty cache or on error, which SetRowFilter treats as
            // no extra clause.
            string RetVal = "";
            StringBuilder builder = new StringBuilder();

            try
            {
                // A null list (after an error) or an empty one produces no clause.
                ArrayList serialNumbers = GetSerialNumbersFromLastStates(); ;

                if (serialNumbers != null && serialNumbers.Count > 0)
                {
                    builder.Append("(");

                    int count = 0;

                    // Each element is unboxed to int, so the "Serial No" values must be boxed
                    // ints.
                    foreach (int serial in serialNumbers)
                    {
                        if (count > 0)
                        {
                            builder.Append(" OR ");
                        }

                        // Example: serial numbers 3 and 7 produce "([Serial No] = 3 OR [Serial No]
                        // = 7)"; the brackets allow the column name to contain a space.
                        builder.Append("["); builder.Append("Serial No"); builder.Append("]");
                        builder.Append(" = "); builder.Append(serial);

                        count++;
                    }

                    builder.Append(")");

                    RetVal = builder.ToString();
                }
            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in GetLastStateConditionText of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(
                    this, errMsg + Environment.NewLine + e.ToString());
            }

            return RetVal;
        }

        /// <summary>
        /// From the dictionary of last diagnosis states, collect serial numbers.
        /// </summary>
        /// <returns>List of serial numbers of last diagnosis state or null if an error occured</returns>
        private ArrayList GetSerialNumbersFromLastStates()
        {
            // Yields one entry per project node, the serial number of its most recent row, in the
            // dictionary's enumeration order.
            ArrayList RetVal = new ArrayList();

            try
            {
                foreach (C1DataRow row in mLastDiagnosisStates.Values)
                {
                    RetVal.Add(row["Serial No"]);
                }
            }
            catch (Exception e)
            {
                string errMsg = String.Format(
                    "Error in GetSerialNumbersFromLastStates of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(this, errMsg + Environment.NewLine + e.ToString());

                RetVal = null;
            }

            return RetVal;
        }

        /// <summary>
        /// Retrieve management objects for the table.
        /// </summary>
        private C1DataView GetDataView(string tableName)
        {
            // Returns null for a name not registered in the constructor; SetRowFilter relies on
            // its own catch for that case.
            C1DataView RetVal = null;

            try
            {
                if (this.mDataViews.ContainsKey(tableName))
                {
                    RetVal = this.mDataViews[tableName];
                }
            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in GetDataView of '{0}'. DataView not found.", e.ToString());

                GlobalVariables.PWErrorHandler.Add(
                    this, errMsg + Environment.NewLine + e.ToString());

                RetVal = null;
            }

            return RetVal;
        }

        /// <summary>
        /// update events of PWBO are fired while there
        /// is no access to resources in the main window.
        /// Therefore, invoke the actual event handling code.
        /// 
        /// This routine is called from the PWBO event handler OnDiagnosisUpdate.
        /// OnDiagnosisUpdate may be invoked from any worker thread.
        /// However, all clients/adapters should assume that the PWBO belongs
        /// to the Main Thread, and hence, the GUI Thread is used to update the DataSet.
        /// </summary>
        private void OnDiagnosisUpdate(object sender, IOnDiagnosisUpdateEventArgs e)
        {
            try
            {
                // BeginInvoke queues the update on the GUI thread and returns without waiting, so
                // the row appears after this handler has returned; the current data set and the
                // node travel as the delegate's arguments.
                this.mGuiThreadInvoker.BeginInvoke(
                    new UpdateDataSetDelegate(this.UpdateDataSet),
                    new object[] { this.mCurrentStateDataSet, e.Node });
            }
            catch (Exception exc)
            {
                string errMsg = String.Format(
                    "Error occured in OnDiagnosisUpdate of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(
                    this, errMsg + Environment.NewLine + exc.ToString());
            }
        }

        private bool CheckIfStatusHasChanged(string projectNodeId, PACTwareEnumProjectNodeDiagnosisState projectNodeDiagnosisState)
        {
            // Starts as true, so a node with no recorded row counts as changed and gets its first
            // row.
            bool RetVal = true;

            try
            {
                if (this.mLastDiagnosisStates.ContainsKey(projectNodeId))
                {
                    C1DataRow dataRow = this.mLastDiagnosisStates[projectNodeId];
                    // Both sides are compared as ints, the stored one read from the node's latest
                    // row; equal values mean the update repeats the known status and no row is
                    // added.
                    int storedStatus = System.Convert.ToInt32(dataRow["Status"]);
                    int newStatus = System.Convert.ToInt32(projectNodeDiagnosisState);

                    if (storedStatus == newStatus)
                    {
                        RetVal = false;
                    }
                }
            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in CheckIfStatusHasChanged of '{0}':", this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(
                    this, errMsg + Environment.NewLine + e.ToString());

                // On error no row is added for this update.
                RetVal = false;
            }
            
            return RetVal;
        }

        /// <summary>
        /// Update the data set --> the notifications are invoked in the main
        /// GUI thread.
        /// </summary>
        private void UpdateDataSet(
            C1DataSet dataSet, IPACTwareProjectNodeDiagnosis diagnosisNode)
        {
            // Runs on the GUI thread through BeginInvoke; the lock also orders it against export
            // and clear running on other threads.
            lock (this.mProtect)
            {
                
                try
                {
                    // Get IPACTwareDescriptor and node class:
                    IPACTwareDescriptor descriptor = diagnosisNode as IPACTwareDescriptor;
                    // Nodes without a descriptor are ignored, because the descriptor id is the key
                    // of the last-state cache.
                    if (descriptor != null)
                    {
                        bool statusHasChanged = CheckIfStatusHasChanged(descriptor.id, diagnosisNode.State);

                        if (statusHasChanged)
                        {
                            IPACTwareProjectNode node = diagnosisNode as IPACTwareProjectNode;
                            IPACTwareProjectNode3 node3 = diagnosisNode as IPACTwareProjectNode3;
                            // Re-cast from the project node, so all three interface views must
                            // come from the same object for a row to be added.
                            descriptor = node as IPACTwareDescriptor;

                            // If any cast fails or the catalogue object is null, the update is
                            // dropped and the cache keeps the previous row, so the same status can
                            // count as changed again on the next update.
                            if (node != null && node3 != null && descriptor != null)
                            {
                                IPACTwareCatalogueNode template = node.CatalogueObject;

                                // Within this block the serial counter is incremented before being
                                // stored. The row is cached for its node before the filter is
                                // reapplied, so a "show only last state" filter includes the new
                                // row's serial and drops the node's previous one.
                                if (template != null)
                                {

                                    // The new row to insert:
                                    C1DataRow row = this.mCurrentStateDataSet.TableViews["CurrentDiagnosisStateTable"].AddNew();

                                    // Write data into the row:
                                    row["Serial No"] = mCountSerialNo = mCountSerialNo + 1;
                                    row["Status"] = (int)diagnosisNode.State;
                                    // Example: a timestamp of 10:15:30.750 is stored as 10:15:30,
                                    // with DateTimeKind Unspecified.
                                    row["Timestamp status"] = new DateTime(diagnosisNode.TimeStamp.Year, diagnosisNode.TimeStamp.Month,
                                        diagnosisNode.TimeStamp.Day, diagnosisNode.TimeStamp.Hour, diagnosisNode.TimeStamp.Minute,
                                        diagnosisNode.TimeStamp.Second); //timestamp from driver, not from quanevel arrives data without milliseconds
                                    row["Address"] = node3.Address;
                                    row["Device tag"] = node.Tagname;
                                    row["Device type (DTM)"] = node.DeviceName;
                                    row["ProjectNodeId"] = descriptor.id;

                                    // Remember the oldest and newest diagnosisState for TimeFilter
                                    RememberOldestTimeStamp(row, ref this.mOldestDiagnosisState);
                                    // After this, the row replaces its node's cached latest row,
                                    // the last filter is reapplied, and the view and then the
                                    // table view are refreshed, in that order.
                                    RememberNewestTimeStamp(row, ref this.mNewestDiagnosisState);

                                    // Remember the last diagnoseState for each project node:
                                    UpdateLastStateList(row);

                                    // Update row filter for "show only last state":
                                    // --> use last filter defined by user
                                    UpdateRowFilter(this.mCurrentStateDataView.TableName, this.mLastFilterSettings);

                                    //Refresh of dataview is necessary because dont refresh when row filter is used
                                    mCurrentStateDataView.Refresh();

                                    //Refresh of CurrentStateDataSet.TableViews["CurrentDiagnosisStateTable"] is necessary for filter the displayed rows after the use of rowfilter
                                    mCurrentStateDataSet.TableViews["CurrentDiagnosisStateTable"].Refresh();
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    string errMsg = "";
                    errMsg = String.Format(
                        "Error occured in UpdateDataSet of '{0}':", this.GetType().FullName);

                    GlobalVariables.PWErrorHandler.Add(
                        null, errMsg + Environment.NewLine + e.ToString());
                }
            }
        }

        /// <summary>
        /// Saves oldest diagnosis state as reference
        /// </summary>
        private void RememberOldestTimeStamp(C1DataRow newRow, ref C1DataRow variableToSaveStateIn)
        {
            // The first row seeds the marker; after that a row replaces it only if strictly older,
            // so among equal timestamps the earliest-added row is kept. Example: with the marker
            // at 10:00, a new row at 09:59 replaces it and another at 10:00 does not.
            if (variableToSaveStateIn == null)
            {
                variableToSaveStateIn = newRow;
            }

            // The cast needs a DateTime in "Timestamp status", so callers set that field before
            // calling.
            DateTime timeStampOfNewRow = (DateTime)newRow["Timestamp status"];

            if (timeStampOfNewRow < (DateTime)variableToSaveStateIn["Timestamp status"])
            {
                variableToSaveStateIn = newRow;
            }
        }

        /// <summary>
        /// Saves newest diagnosis state as reference
        /// </summary>
        private void RememberNewestTimeStamp(C1DataRow newRow, ref C1DataRow variableToSaveStateIn)
        {
            // Mirror of the oldest case with a strict greater-than: a new row at 10:01 replaces a
            // marker at 10:00, and a second row at 10:01 leaves the first one in place.
            if (variableToSaveStateIn == null)
            {
                variableToSaveStateIn = newRow;
            }

            DateTime timeStampOfNewRow = (DateTime)newRow["Timestamp status"];

            if (timeStampOfNewRow > (DateTime)variableToSaveStateIn["Timestamp status"])
            {
                variableToSaveStateIn = newRow;
            }
        }

        /// <summary>
        /// Update list of last diagnosis states for each project node.
        /// </summary>
        private void UpdateLastStateList(C1DataRow dataRow)
        {
            try
            {
                // The node id string is the key, so each node keeps only its newest row; a null id
                // makes the dictionary indexer throw, which is reported and leaves the cache
                // unchanged.
                string projectNodeId = dataRow["ProjectNodeId"] as string;
                this.mLastDiagnosisStates[projectNodeId] = dataRow;
            }
            catch (Exception e)
            {
                string errMsg = "";
                errMsg = String.Format(
                    "Error occured in UpdateLastStateList of {0}:" + Environment.NewLine + e.ToString(), this.GetType().FullName);

                GlobalVariables.PWErrorHandler.Add(
                    this, errMsg);
            }
        }

        #endregion

        #region Components Designer generated code
        /// <summary>
        /// Required methods for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DiagnosisDataManager));
            this.mCurrentStateSchemaDef = new C1.Data.C1SchemaDef();
            this.mCurrentStateDataSet = new C1.Data.C1DataSet();
            this.mCurrentStateDataView = new C1.Data.C1DataView();
            this.mHistoryStateSchemaDef = new C1.Data.C1SchemaDef();
            this.mHistoryStateDataSet = new C1.Data.C1DataSet();
            this.mHistoryStateDataView = new C1.Data.C1DataView();
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateSchemaDef)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateDataSet)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateDataView)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateSchemaDef)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateDataSet)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateDataView)).BeginInit();
            this.SuspendLayout();
            // 
            // mCurrentStateSchemaDef
            // 
            this.mCurrentStateSchemaDef.DataObjectsAssemblyFlags = C1.Data.DataObjectsAssemblyFlags.typedDataObjects | C1.Data.DataObjectsAssemblyFlags.compactFramework;
            this.mCurrentStateSchemaDef.DummyImage = ((System.Drawing.Bitmap)(resources.GetObject("mCurrentStateSchemaDef.DummyImage")));
            this.mCurrentStateSchemaDef.SerializedSchemaXML = this.mCurrentStateSchemaDef.GetSchemaFromResources(resources, "mCurrentStateSchemaDef", this);
            this.mCurrentStateSchemaDef.SerializedDesignTimeOptionsXML = this.mCurrentStateSchemaDef.GetDesignTimeOptionsFromResources(resources, "mCurrentStateSchemaDef", this);
            // 
            // mCurrentStateDataSet
            // 
            this.mCurrentStateDataSet.BindingContextCtrl = this;
            this.mCurrentStateDataSet.DataLibrary = "";
            this.mCurrentStateDataSet.DataLibraryUrl = "";
            this.mCurrentStateDataSet.DataSetDef = "CurrentDiagnosisStateDataSet";
            this.mCurrentStateDataSet.Locale = new System.Globalization.CultureInfo("");
            this.mCurrentStateDataSet.Name = "mCurrentStateDataSet";
            this.mCurrentStateDataSet.SchemaClassName = "";
            this.mCurrentStateDataSet.SchemaDef = this.mCurrentStateSchemaDef;
            // 
            // mCurrentStateDataView
            // 
            this.mCurrentStateDataView.BindingContextCtrl = this;
            this.mCurrentStateDataView.DataSet = this.mCurrentStateDataSet;
            this.mCurrentStateDataView.TableName = "CurrentDiagnosisStateTable";
            this.mCurrentStateDataView.TableViewName = "";
            // 
            // mHistoryStateSchemaDef
            // 
            this.mHistoryStateSchemaDef.DataObjectsAssemblyFlags = C1.Data.DataObjectsAssemblyFlags.typedDataObjects | C1.Data.DataObjectsAssemblyFlags.compactFramework;
            this.mHistoryStateSchemaDef.DummyImage = ((System.Drawing.Bitmap)(resources.GetObject("mHistoryStateSchemaDef.DummyImage")));
            this.mHistoryStateSchemaDef.SerializedSchemaXML = this.mHistoryStateSchemaDef.GetSchemaFromResources(resources, "mHistoryStateSchemaDef", this);
            this.mHistoryStateSchemaDef.SerializedDesignTimeOptionsXML = this.mHistoryStateSchemaDef.GetDesignTimeOptionsFromResources(resources, "mHistoryStateSchemaDef", this);
            // 
            // mHistoryStateDataSet
            // 
            this.mHistoryStateDataSet.BindingContextCtrl = this;
            this.mHistoryStateDataSet.DataLibrary = "";
            this.mHistoryStateDataSet.DataLibraryUrl = "";
            this.mHistoryStateDataSet.DataSetDef = "HistoryDiagnosisStateDataSet";
            this.mHistoryStateDataSet.Locale = new System.Globalization.CultureInfo("");
            this.mHistoryStateDataSet.Name = "mHistoryStateDataSet";
            this.mHistoryStateDataSet.SchemaClassName = "";
            this.mHistoryStateDataSet.SchemaDef = this.mHistoryStateSchemaDef;
            // 
            // mHistoryStateDataView
            // 
            this.mHistoryStateDataView.BindingContextCtrl = this;
            this.mHistoryStateDataView.DataSet = this.mHistoryStateDataSet;
            this.mHistoryStateDataView.TableName = "HistoryDiagnosisStateTable";
            this.mHistoryStateDataView.TableViewName = "";
            // 
            // DiagnosisDataManager
            // 
            this.Name = "DiagnosisDataManager";
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateSchemaDef)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateDataSet)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mCurrentStateDataView)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateSchemaDef)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateDataSet)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.mHistoryStateDataView)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion
    }

    /// <summary>
    /// Holds the condition and last-state flag from the most recent SetRowFilter call, so
    /// UpdateDataSet can reapply them after each added row.
    /// </summary>
    public class FilterSettings
    {
        public string ConditionText { get; set; }
        public bool ShowOnlyLastState { get; set; }
    }
}
