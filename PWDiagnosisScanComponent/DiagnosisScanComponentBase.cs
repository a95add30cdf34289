using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using PWDiagnosisScanComponent.Logging;
using PWID;
using PWUtil4;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Abstract base class to implement specific diagnosis scan components
    /// </summary>
    public abstract class DiagnosisScanComponentBase : clsPWBase, IPACTwareDiagnosisKernel, ICloneable, IPACTwareActionEvents2, IPACTwareActionEvents
    {
        #region Members

        protected IPACTwareProjectNode mAssociatedProjectNode = null;

        protected string mCurrentRequestId = null;

        /// <summary>
        /// Set once per object at construction, so a clone made by a derived Clone gets its own
        /// identifier.
        /// </summary>
        private string mInstanceId = System.Guid.NewGuid().ToString();
        private bool mIsCanceled = false;
        protected PWUtil4.clsLanguage mMainLanguage;
        /// <summary>
        /// Guards only the cancel flag; event raising uses its own lock so that a long listener
        /// call does not block IsCanceled.
        /// </summary>
        private readonly object mLockObj = new object();
        private readonly object mLockEventOnUpdateDeviceDiagnosisState = new object();
        /// <summary>
        /// Set by BeforeNewProject and cleared by OnOpenProject and OnNewProject; while it is true
        /// no result or failure reaches listeners.
        /// </summary>
        private bool mIsPactwareShutDownActive = false;
        private IPACTwareKernel mPWBO;

        #endregion

        #region Events

        private OnDiagnosisUpdateEventHandler mOnUpdateDeviceDiagnosisState;

        #endregion

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        protected DiagnosisScanComponentBase()
        {

        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="mainLanguage">Language to use for string resources</param>
        public DiagnosisScanComponentBase(clsLanguage mainLanguage)
        {
            this.mMainLanguage = mainLanguage;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets/sets if scan is canceled
        /// </summary>
        protected bool IsCanceled
        {
            get
            {
                bool returnValue;

                // The flag is written by Cancel and read by the scanning code, which may run on
                // another thread.
                lock (this.mLockObj)
                {
                    returnValue = this.mIsCanceled;
                }

                return returnValue;
            }

            set
            {
                lock (this.mLockObj)
                {
                    this.mIsCanceled = value;
                }
            }
        }

        #endregion

        #region Abstract methods

        /// <summary>
        /// Call to update the device diagnosis. Implement in derived classes
        /// </summary>
        public abstract bool UpdateDeviceDiagnosis();

        /// <summary>
        /// Clones the object
        /// </summary>
        /// <returns>Clone</returns>
        public abstract object Clone();

        #endregion

        #region protected methods

        /// <summary>
        /// Takes the same lock that RaiseEventOnUpdateDeviceDiagnosisState takes again; C# locks
        /// are re-entrant, so the nested acquire on the same thread does not deadlock.
        /// </summary>
        private void NotifyListenersThatDiagnosisUpdateFailed(PACTwareEnumProjectNodeDiagnosisState diagnosisState)
        {
            lock (this.mLockEventOnUpdateDeviceDiagnosisState)
            {
                if (!this.mIsPactwareShutDownActive)
                {
                    if (this.mOnUpdateDeviceDiagnosisState != null)
                    {
                        // The cast gives null if the node does not implement
                        // IPACTwareProjectNodeDiagnosis, and the next line then throws.
                        IPACTwareProjectNodeDiagnosis iPACTwareProjectNodeDiagnosis = this.mAssociatedProjectNode as IPACTwareProjectNodeDiagnosis;

                        // State and time stamp are written on the node before the event, so
                        // listeners reading the node see the failure values.
                        iPACTwareProjectNodeDiagnosis.State = diagnosisState;

                        iPACTwareProjectNodeDiagnosis.TimeStamp = DateTime.Now;

                        RaiseEventOnUpdateDeviceDiagnosisState(this, new OnDiagnosisUpdateEventArgs(iPACTwareProjectNodeDiagnosis, false, iPACTwareProjectNodeDiagnosis.State, iPACTwareProjectNodeDiagnosis.TimeStamp));
                    }
                }
            }
        }

        /// <summary>
        /// Raise the 'OnUpdateDeviceDiagnosisState' event
        /// </summary>
        /// <param name="sender">Object that is raising the event</param>
        /// <param name="e">Event arguments</param>
        protected void RaiseEventOnUpdateDeviceDiagnosisState(object sender, OnDiagnosisUpdateEventArgs e)
        {
            // Unloading, logging and calling listeners happen under one lock, so two results
            // cannot interleave and none is delivered once shutdown has started.
            lock (this.mLockEventOnUpdateDeviceDiagnosisState)
            {
                if (!this.mIsPactwareShutDownActive)
                {
                    // free the com object on the session
                    this.Unload();

                    // log scan result
                    Log.Info(this.mAssociatedProjectNode, null,
                        string.Format("Scan result: state={0} success={1} timestamp={2}", e.State.ToString(), e.Success, e.TimeStamp),
                        null, this, new System.Diagnostics.StackTrace(false));

                    if (this.mOnUpdateDeviceDiagnosisState != null)
                    {
                        // Listeners run inside the lock and after Unload, so by the time they are
                        // called this component is no longer a callback observer or event sink.
                        this.mOnUpdateDeviceDiagnosisState(sender, e);
                    }
                }
            }
        }

        /// <summary>
        /// Cancel current diagnosis scan
        /// </summary>
        public virtual bool Cancel()
        {
            // The flag is set before unloading so that a scan still running sees the cancel even
            // if Unload throws.
            IsCanceled = true;
            Unload();

            return true;
        }

        /// <summary>
        /// Initialize component instance
        /// </summary>
        /// <param name="node">Project node associated with this component</param>
        /// <param name="pwbo">PACTware base object for interaction</param>
        public virtual bool Initialize(PWID.IPACTwareProjectNode node, PWID.IPACTwareKernel pwbo)
        {
            bool success = true;

            try
            {
                this.mPWBO = pwbo;

                // store interfaces for later use
                GlobalVariables.PWErrorHandler = pwbo as IPACTwareErrorHandler;

                //installing log interface
                GlobalVariables.PWLog3 = pwbo as IPACTwareLog3;

                mAssociatedProjectNode = node;

                // modDebug keeps static state and returns early after its first call, so only the
                // first host object passed here is used for tracing.
                PWDiagnosisScanComponent.modDebug.Initialize(pwbo);

                // add a sink for the action events
                ((IPACTwareAction)pwbo).AddEventSink(this);
            }
            catch (System.Exception ex)
            {
                string s = "Error on initializing diagnosis scan component:" + Environment.NewLine + ex.ToString();

                // If the failure happened before PWLog3 was set, or the host lacks IPACTwareLog3,
                // PWLog3 is null here and this call throws out of the catch block.
                GlobalVariables.PWLog3.Add(this, null, PWID.PACTwareEnumLogTyp.ID_LOG_ERROR, s);

                success = false;
            }

            return success;
        }

        /// <summary>
        /// Clear pactware objects and callback observer
        /// </summary>
        public bool Unload()
        {
            // Returns only whether the node observer was removed; removing the event sink does not
            // affect the result.
            var isRemoved = false;
            if (mAssociatedProjectNode != null)
            {
                isRemoved = mAssociatedProjectNode.RemoveObjectCallbackObserver(this);
            }

            if (mPWBO != null)
            {
                ((IPACTwareAction)mPWBO).RemoveEventSink(this);
            }
            // Cleared so that a second Unload, for example Cancel followed by raising a result,
            // does not remove the sink twice.
            mPWBO = null;

            return isRemoved;
        }

        #endregion

        #region IPACTwareDiagnosisKernel Members

        /// <summary>
        /// Raised when diagnosis information has been updated
        /// </summary>
        public event OnDiagnosisUpdateEventHandler OnUpdateDeviceDiagnosisState
        {
            // Add and remove are not guarded by the event lock; delegate combining produces a new
            // delegate, so the raise path sees either the old or the new list.
            add
            {
                this.mOnUpdateDeviceDiagnosisState += value;
            }
            remove
            {
                this.mOnUpdateDeviceDiagnosisState -= value;
            }
        }

        #endregion

        #region IPACTwareObject Members

        /// <summary>
        /// Gets a direct name for that instance of an pactware object
        /// In the PAC standard this was a parameter of the Initialize method,
        /// but FDT 2.0 verifies PAC objects to see if they implement this named property
        /// </summary>
        public override string IPACTwareInfomation_Name
        {
            get { return this.GetType().Name; }
        }

        /// <summary>
        /// Returns the type of the pactware object
        /// In the PAC standard this was a parameter of the Initialize method,
        /// but FDT 2.0 verifies PAC objects to see if they implement this named property
        /// </summary>
        public override PWID.PACTwareEnumObjectTyp IPACTwareDescriptor_typ
        {
            get { return PWID.PACTwareEnumObjectTyp.ID_OTHERS; }
        }

        #endregion

        #region IPACTwareDiagnosisKernel Members

        /// <summary>
        /// Gets a unique identifier for this instance.
        /// </summary>
        public string InstanceId
        {
            get
            {
                return mInstanceId;
            }
        }

        #endregion

        #region Error logging

        /// <summary>
        /// Log an exception
        /// </summary>
        /// <param name="ex">Exception</param>
        /// <param name="details">Additional details</param>
        /// <param name="fdtCall">action type from #FdtCalls enum</param>
        protected void LogExceptionErrorAndSetDiagnosisStateToPassive(Exception ex, string details, string fdtCall)
        {
            // Used when the device cannot be scanned at all; the node is reported as not supported
            // rather than as faulted.
            this.LogExceptionError(ex, details, fdtCall, PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED);
        }

        /// <summary>
        /// Log an Exception
        /// </summary>
        /// <param name="ex">Exception</param>
        /// <param name="details">Additional details</param>
        /// <param name="fdtCall">action type from #FdtCalls enum</param>
        /// <param name="diagnosisState">Diagnosis state to be set</param>
        protected void LogExceptionError(Exception ex, string details, string fdtCall, PACTwareEnumProjectNodeDiagnosisState diagnosisState)
        {
            StringBuilder detailsBuilder = new StringBuilder();
            if (!string.IsNullOrEmpty(details))
            {
                detailsBuilder.Append("Details:");
                detailsBuilder.Append(System.Environment.NewLine);
                detailsBuilder.Append(details);
                detailsBuilder.Append(System.Environment.NewLine);
                detailsBuilder.Append(System.Environment.NewLine);
            }

            if (ex != null)
            {
                detailsBuilder.Append("Exception:");
                detailsBuilder.Append(System.Environment.NewLine);
                detailsBuilder.Append(ex.ToString());
            }

            // default error message before getting string resource
            string errorString = GlobalConstants.DiagnosisScanErrorMessage;
            // The caption is only used when it is non-empty, so a blank caption gives the generic
            // text instead of a message with empty quotes.
            if (mAssociatedProjectNode != null && !string.IsNullOrEmpty(mAssociatedProjectNode.Caption))
            {
                // default error message before getting string resource
                errorString = string.Format(GlobalConstants.DiagnosisScanErrorMessageDTM, mAssociatedProjectNode.Caption);
            }

            if (mMainLanguage != null)
            {
                // Resource 1000 is the generic message and 1001 the one with the caption; the
                // English text serves as the fallback for GetString.
                string stringResourceId = "1000";
                if (mAssociatedProjectNode != null && !string.IsNullOrEmpty(mAssociatedProjectNode.Caption))
                {
                    stringResourceId = "1001";
                    // The localized 1001 text must contain a {0} placeholder; a malformed resource
                    // makes string.Format throw, and the failure is never logged or reported.
                    errorString = string.Format(mMainLanguage.GetString("PWDiagnosisScanComponent", stringResourceId, errorString), mAssociatedProjectNode.Caption);
                }
                else
                {
                    errorString = mMainLanguage.GetString("PWDiagnosisScanComponent", stringResourceId, errorString);
                }
            }

            // log the error
            GlobalVariables.PWLog3.Add(this, null, PWID.PACTwareEnumLogTyp.ID_LOG_ERROR, errorString +
                                                               System.Environment.NewLine + detailsBuilder.ToString());

            if (ex != null)
            {
                Log.Exception(this.mAssociatedProjectNode, fdtCall, null, details, ex, this);
            }
            else
            {
                Log.Error(this.mAssociatedProjectNode, fdtCall, null, details, this);
            }

            // notify listeners
            this.NotifyListenersThatDiagnosisUpdateFailed(diagnosisState);
        }

        #endregion

        #region IPACTwareActionEvents Members

        /// <summary>
        /// Occurs every time the action OpenProject is called on the Kernel
        /// </summary>
        /// <param name="success"></param>
        void IPACTwareActionEvents.OnOpenProject(bool success)
        {
            // Opening a project ends the blocking started in BeforeNewProject.
            this.mIsPactwareShutDownActive = false;
        }

        /// <summary>
        /// Occurs every time the action NewProject is called on the Kernel
        /// </summary>
        /// <param name="success"></param>
        void IPACTwareActionEvents.OnNewProject(bool success)
        {
            this.mIsPactwareShutDownActive = false;
        }

        /// <summary>
        /// Occurs every time the action SaveProject is called on the Kernel
        /// </summary>
        void IPACTwareActionEvents.OnSaveProject()
        {
        }

        /// <summary>
        /// Occurs when scanning DCs, allows anyone to implement dependency rules
        /// </summary>
        bool IPACTwareActionEvents.ScanDeviceCatalogueValid()
        {
            return (true);
        }

        /// <summary>
        /// Occurs when Scanntg DCs, but after the operation is completed
        /// </summary>
        void IPACTwareActionEvents.OnScanDeviceCatalgue(bool success)
        {
        }

        /// <summary>
        /// Occurs when the state of certain Features is changed.
        /// This allows you to modify the behaviour of a PAC objects.
        /// 
        /// Currently supported:
        /// "OfflineMode" ... called when the user switched to the offline mode
        /// </summary>
        void IPACTwareActionEvents.OnChangeState(string id, bool state)
        {

        }

        #endregion

        #region IPACTwareActionEvents Members

        /// <summary>
        /// Occurs every time the action SaveProject is called on the Kernel
        /// </summary>
        void IPACTwareActionEvents2.OnSaveProject2(bool success)
        {
        }
        /// <summary>
        /// Occurs every time the action OpenProject is called on the Kernel
        /// </summary>
        void IPACTwareActionEvents2.BeforeOpenProject()
        {
        }
        /// <summary>
        /// Occurs every time the action NewProject is called on the Kernel
        /// </summary>
        void IPACTwareActionEvents2.BeforeNewProject()
        {
            // From here until OnOpenProject or OnNewProject, results and failures are dropped.
            this.mIsPactwareShutDownActive = true;
        }
        /// <summary>
        /// Occurs every time the action SaveProject is called on the Kernel
        /// </summary>
        void IPACTwareActionEvents2.BeforeSaveProject()
        {
        }

        /// <summary>
        /// Occurs when scanning DCs, but before the operation is started
        /// </summary>
        void IPACTwareActionEvents2.BeforeScanDeviceCatalogue()
        {
        }
 
        #endregion
    }
}
