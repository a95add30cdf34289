/*
 * Exposes diagnosis data to callers through two interfaces by forwarding each call to one
 * DiagnosisDataManager. Initialize must run first: it publishes the kernel as the shared error
 * handler and builds the manager, which subscribes to the kernel's diagnosis updates. Before that,
 * the first interface's members dereference a null manager and throw. The four timestamp
 * properties of the second interface guard against this and return DateTime.Now.
 */
namespace PWDiagnosisData
{
    using System;
    using C1.Data;
    using PWID;
    using PWUtil4;
    using global::PWDiagnosisData.PWDiagnosisScan;

    public class PWDiagnosisData : IPACTwareDiagnosisData, IPACTwareDiagnosisData2
    {
        /// <summary>
        /// Null until Initialize runs; every forwarding member depends on it.
        /// </summary>
        private DiagnosisDataManager mDiagnosisDataManager;

        #region IPACTwareDiagnosisData Members

        bool IPACTwareDiagnosisData.Initialize(IPACTwareKernel pwbo, IPACTwareGUIThreadInvoker guiThreadInvoker)
        {
            // The manager's error paths report through this static field, so it is set before the
            // manager is built; the as cast leaves it null when the kernel does not implement the
            // error handler interface.
            GlobalVariables.PWErrorHandler = pwbo as IPACTwareErrorHandler;

            // The same kernel object is cast to the diagnosis interface whose update event the
            // manager subscribes to; the manager's constructor catches and reports failures in its
            // own setup instead of throwing them.
            mDiagnosisDataManager = new DiagnosisDataManager(pwbo as IPACTwareDiagnosis, guiThreadInvoker);

            // Returns true whenever no exception escapes, even if the manager's constructor caught
            // and reported an error.
            return true;
        }

        object IPACTwareDiagnosisData.CurrentStateDataView
        {
            get
            {
                return mDiagnosisDataManager.CurrentStateDataView;
            }
        }

        object IPACTwareDiagnosisData.HistoryStateDataView
        {
            get
            {
                return mDiagnosisDataManager.HistoryStateDataView;
            }
        }

        void IPACTwareDiagnosisData.EnableGuiThreadAccess(object control)
        {
            // A non-Control argument becomes null through the as cast, which clears the stored
            // control just as DisableGuiThreadAccess does.
            System.Windows.Forms.Control controlToAccessGuiThread = control as System.Windows.Forms.Control;
            mDiagnosisDataManager.ControlToAccessGuiThread = controlToAccessGuiThread;
        }

        void IPACTwareDiagnosisData.DisableGuiThreadAccess()
        {
            mDiagnosisDataManager.DisableGuiThreadAccess();
        }

        bool IPACTwareDiagnosisData.SetRowFilter(string tableName, string conditionText, bool showOnlyLastState)
        {
            return mDiagnosisDataManager.SetRowFilter(tableName, conditionText, showOnlyLastState);
        }

        void IPACTwareDiagnosisData.ExportToCsv(string fullFileName, bool includeHeaderRow)
        {
            mDiagnosisDataManager.ExportToCsv(fullFileName, includeHeaderRow);
        }
        void IPACTwareDiagnosisData.ImportFromCsv(string fullFileName)
        {
            mDiagnosisDataManager.ImportFromCsv(fullFileName);
        }

        void IPACTwareDiagnosisData.Clear(string tableName)
        {
            mDiagnosisDataManager.Clear(tableName);
        }

        #endregion

        #region IPACTwareDiagnosisData2 Members

        public System.DateTime OldestTimeStampFromCurrentStateDataSet
        {
            get
            {
                // Guards against use before Initialize, in which case the current time is reported
                // as both the oldest and the newest bound.
                if (mDiagnosisDataManager != null)
                {
                    return mDiagnosisDataManager.OldestDiagnosisStateTimeStamp;
                }
                else
                {
                    return System.DateTime.Now;
                }
            }
        }

        public System.DateTime NewestTimeStampFromCurrentStateDataSet
        {
            get
            {
                if (mDiagnosisDataManager != null)
                {
                    return mDiagnosisDataManager.NewestDiagnosisStateTimeStamp;
                }
                else
                {
                    return System.DateTime.Now;
                }
            }
        }

        /// <summary>
        /// The history pair reports the span of rows loaded by ImportFromCsv, not of live updates.
        /// </summary>
        public System.DateTime OldestTimeStampFromHistoryStateDataSet
        {
            get
            {
                if (mDiagnosisDataManager != null)
                {
                    return mDiagnosisDataManager.OldestDiagnosisStateFromCsv;
                }
                else
                {
                    return System.DateTime.Now;
                }
            }
        }

        public System.DateTime NewestTimeStampFromHistoryStateDataSet
        {
            get
            {
                if (mDiagnosisDataManager != null)
                {
                    return mDiagnosisDataManager.NewestDiagnosisStateFromCsv;
                }
                else
                {
                    return System.DateTime.Now;
                }
            }
        }

        #endregion
    }
}
