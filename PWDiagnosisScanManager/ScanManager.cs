/*
 * Runs a diagnosis scan over a set of project nodes: unconnected nodes are connected and private
 * dialogs are disabled, then each device node's state is read through a scan component cached per
 * node and reported via OnDiagnosisUpdate. Control moves by events. A component's state event, or
 * the expiry of the response wait timer, calls TryToUpdateNextNode, which starts the next device,
 * ends a cycle or calls Finish. Finish cancels the active component, starts disconnecting what the
 * scan connected, restores dialogs and raises Cancelled and Finished once per run. In cyclic mode
 * both the end of the node list and a one-shot timer must occur before the next cycle.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Timers;
using Jigfdt.Fdt100;
using PWDiagnosisScanManager.Util;
using PWID;
using PWUtil4;

namespace PWDiagnosisScanManager
{
    /// <summary>
    /// Class <c>ScanManager</c> implements IPACTwareDiagnosis.
    /// This class is used to receive device states of the connected devices. These states are needed
    /// to notify PACTware if there are failures in the network.
    /// </summary>
    public partial class ScanManager : IPACTwareDiagnosis, IDisposable, IPACTwareDescriptor, IPACTwareProgramParameterEvents,
                               IPACTwareProjectEvents3, IPACTwareActionEvents2, IPACTwareActionEvents, IPACTwareDiagnosis2
    {
        #region "Class variables"

        /// <summary>
        /// Maximum time in milliseconds a scan component may take to answer before its node is
        /// marked DIAGNOSIS_PASSIVE and the scan moves on. OnSetParameter overwrites it, and a
        /// value of zero or less arms no response wait timer at all.
        /// </summary>
        private int mMaxResponseWaitTime = GlobalConstants.MAX_RESPONSE_WAIT_TIME_DEFAULT;

        private IPACTwareProgramParameter mProgramParameter; //refence to the parameter pool
        /// <summary>
        /// Set when the response wait timer fires before the answer, so that
        /// OnDiagnosisUpdateOfScanComponent drops the late answer. ResetResponseWaitTimer clears it
        /// again before the next request.
        /// </summary>
        private bool mIsResponseWaitTimeElapsed;
        private Timer mResponseWaitTimer;
        /// <summary>
        /// The component whose answer is awaited. Finish and the timeout handler cancel it and
        /// detach the handler, and the timeout handler maps it back to its node through
        /// GetProjectNode.
        /// </summary>
        private IPACTwareDiagnosisKernel mCurrentActiveScanComponent;


        /// <summary>
        /// One-shot timer, created anew for each cycle, that marks the moment the minimum cycle
        /// time has passed.
        /// </summary>
        private Timer mCyclicUpdateTimer;
        /// <summary>
        /// Together with mIsLastCyclicUpdateAlreadyFinished this forms a handshake: whichever comes
        /// second, the timer tick or the end of the node list, starts the next cycle.
        /// SetUpCyclicTimer clears both flags for each new cycle.
        /// </summary>
        private bool mHasCyclicUpdateTimerAlreadyTicked = false;
        private bool mIsActive = false;
        private bool mIsCanceled = false;
        private bool mIsCyclicUpdate = false;
        /// <summary>
        /// Set by ResetClassVariablesAndNotifyListeners and RestoreAfterError so that a run is
        /// wound up once, even though Finish can run again from OnDisconnectNode. It is cleared
        /// only when a new run starts.
        /// </summary>
        private bool mIsFinishedCompletely = false;
        private bool mIsLastCyclicUpdateAlreadyFinished = false;
        /// <summary>
        /// Minimum cycle length in milliseconds. It becomes the Interval of the cycle timer.
        /// </summary>
        private int mMinCycleTime = 0;
        private DateTime mCycleStartTime;
        private DateTime mCycleFinishTime;
        /// <summary>
        /// Zero-based position in mNodesToUpdate from which the next device node is searched.
        /// GetNextDeviceNodeToUpdate moves it past the node it returns.
        /// </summary>
        private int mNextNodeToUpdate = 0;
        /// <summary>
        /// Nodes that were not connected when the run started. Connect removes each one as it
        /// requests its connection.
        /// </summary>
        private ArrayList mNodesToConnect = new ArrayList();
        /// <summary>
        /// Topmost unconnected ancestors of the nodes to connect, filled by AddNodeToDisconnectList
        /// without duplicates. Both Disconnect() and OnDisconnectNode take the entry at index 0.
        /// </summary>
        private ArrayList mNodesToDisconnect = new ArrayList();
        private ArrayList mNodesToUpdate;
        /// <summary>
        /// Keys are project nodes. An entry is added only after Initialize succeeded, and a cloned
        /// component replaces the cached one on each later turn of that node.
        /// </summary>
        private Hashtable mLoadedScanComponents = new Hashtable(); //stores scan components and their project nodes
        /// <summary>
        /// The result reported with the Finished event. Any node that fails sets it to false, and
        /// it returns to true only after Finished has been raised.
        /// </summary>
        private bool mSuccess = true;
        /// <summary>
        /// StartDiagnosisUpdate, OnNextCyclicUpdate, OnDiagnosisUpdateOfScanComponent and
        /// OnResponseWaitTimeElapsed each run inside this Protector's Protect scope.
        /// </summary>
        private Protector mLock = new Protector();
        private object mLockFinishMethod = new object();

        private IPACTwareKernel mPWBO;
        private IPACTwareProjectNodeCollection mIPACTwareProjectNodeCollection;
        /// <summary>
        /// The node whose connect result OnConnectNode waits for. After Connect has walked the
        /// whole list, it holds the last node requested. Finish clears it, so connect results that
        /// arrive later are ignored.
        /// </summary>
        private IPACTwareProjectNode mCurrentConnectingNode;
        /// <summary>
        /// Compared with the id that OnDisconnectNode receives. Only a match continues the
        /// disconnect chain.
        /// </summary>
        private IPACTwareProjectNode mCurrentDisconnectingNode;
        private IPACTwareGUIThreadInvoker mPWGuiThreadInvoker;

        private clsLanguage mMainLanguage;
        private IPACTwareUIKernel mPWPO;

        /// <summary>
        /// Set by BeforeNewProject and cleared by OnOpenProject and OnNewProject. While it is set,
        /// IsTopologyChangeAllowed lets every change through.
        /// </summary>
        private bool mIsPactwareShutDownActive = false;

        //list of project nodes used in diagnosis scanning whose private dialogs were enabled before diagnosis scan began
        private List<IPACTwareProjectNode> mNodesWithPrivateDialogsEnabledBeforeScan =
            new List<IPACTwareProjectNode>();
        #endregion

        #region "Class constructors"

        /// <summary>
        /// Keeps the host interfaces, publishes the error handler, log and standard functionality
        /// through GlobalVariables (the logging calls in this class read PWLog3 from there), and
        /// registers this object as sink for parameter, action and project events. Dispose removes
        /// the same three sinks. The GUI thread invoker is cast directly to IPACTwareUIKernel, so
        /// the object passed in must implement both; message boxes go through that cast.
        /// </summary>
        public ScanManager(IPACTwareKernel pwbo, IPACTwareGUIThreadInvoker guiThreadInvoker,
                           clsLanguage mainLanguage)
        {
            mPWBO = pwbo;
            mPWGuiThreadInvoker = guiThreadInvoker;
            mMainLanguage = mainLanguage;
            mPWPO = (IPACTwareUIKernel)mPWGuiThreadInvoker;

            GlobalVariables.PWErrorHandler = pwbo as IPACTwareErrorHandler;
            GlobalVariables.PWLog3 = pwbo as IPACTwareLog3;
            GlobalVariables.PWStandardFunctionality = new clsPACTware();

            //ParameterPool-Interface
            IPACTwareProgramParameter programParameter = pwbo.UserInterface() as IPACTwareProgramParameter;
            // From here on OnSetParameter receives changes of the parameter pool, which set the
            // response wait timeout.
            programParameter.AddEventSink(this);
            mProgramParameter = programParameter;

            ((IPACTwareAction)mPWBO).AddEventSink((IPACTwareActionEvents)this);
            ((IPACTwareProject3)mPWBO.Project()).AddEventSink3(this);

            modDebug.Initialize(pwbo);
        }

        #endregion

        #region "Class properties"

        /// <summary>
        /// Only the first call per run finishes the scan as cancelled. Later calls do nothing until
        /// StartDiagnosisUpdate clears mIsCanceled again. It returns true in every case.
        /// </summary>
        bool IPACTwareDiagnosis.CancelDiagnosisUpdate()
        {
            modDebug.TraceIn();
            if (!mIsCanceled)
            {
                // Setting the flag before Finish makes OnDiagnosisUpdateOfScanComponent and
                // OnResponseWaitTimeElapsed ignore anything that arrives afterwards.
                mIsCanceled = true;
                FinishDiagnosisScan(true);
            }
            modDebug.TraceOut();
            return true;
        }

        /// <summary>
        /// True from the start of a run until ResetClassVariablesAndNotifyListeners or an error
        /// path clears it.
        /// </summary>
        bool IPACTwareDiagnosis.IsActive
        {
            get { return mIsActive; }
        }

        /// <summary>
        /// Start the diagnosis update for the given DTM(s).
        /// </summary>
        /// <remarks>To start diagnosis update PACTware must not be busy.
        /// While diagnosis request is running no project changes are allowed.
        /// </remarks>
        /// <param name="nodes">The project nodes whose diagnosis state should be read</param>
        /// <param name="cyclicUpdate">If true, continually update diagnosis of the project nodes</param>
        /// <param name="minCycleTime">The minimum time in milliseconds for a cyclic diagnosis update cycle</param>
        /// <returns>True if update diagnosis could be started, else false.</returns>
        bool IPACTwareDiagnosis.StartDiagnosisUpdate(
            IPACTwareProjectNodeCollection nodes, bool cyclicUpdate,
            int minCycleTime)
        {
            // Returns true only when the update of a first device node was started. If nothing
            // could be started, the run is undone here and false is returned. A call made while a
            // run is active also returns false and leaves all state as it is.
            bool success = false;

            // The setup runs inside the same Protect scope as the timer and component handlers.
            using (Protect protect = mLock.Protect)
            {
                if (!mIsActive)
                {
                    // The per-run flags are reset before any node is touched, because they still
                    // hold the values of the previous run.
                    mIsActive = true;
                    mIsCanceled = false;
                    mIsFinishedCompletely = false;
                    mSuccess = true;

                    mIsCyclicUpdate = cyclicUpdate;
                    mMinCycleTime = minCycleTime;

                    try
                    {
                        // The original collection is kept for the event arguments, while the scan
                        // walks the copy made next; OnConnectNode may remove nodes that fail to
                        // connect from that copy. GetNodesToConnect, called after it, also
                        // rebuilds mNodesToDisconnect for this run.
                        mIPACTwareProjectNodeCollection = nodes;
                        //we store the project nodes in an ArrayList to be able to edit them later (no new instance
                        //of the nodes should be created)
                        mNodesToUpdate = StoreProjectNodesInArrayList(nodes);

                        //store project nodes in a list of project nodes to connect
                        mNodesToConnect = GetNodesToConnect(mNodesToUpdate);

                        //disable all private dialogs so that the app DTMs can not be started. The original 
                        //values are restored at the end of the diagnosis update.
                        DisablePrivateDialogs(mNodesToUpdate);

                        // Scanning starts at index 0. In cyclic mode, index 0 also marks the first
                        // node of a cycle, which sets up the cycle timer.
                        mNextNodeToUpdate = 0;                        

                        //Are all nodes connected?
                        if (mNodesToConnect.Count == 0)
                        {
                            //call scan component of first node in StartDiagnosisUpdate                            
                            success = TryToUpdateNextNode();
                        }
                        else //some nodes are not connected then connect
                        {
                            //The corresponding event will notify PACTware where the diagnosis is done
                            Connect(mNodesToConnect[0] as IPACTwareProjectNode);

                            //All recently added objects will be disconnected (in reverse chronological order) when the
                            //diagnosis scan is finished.
                            if (mNodesToUpdate != null && mNodesToUpdate.Count > 0)
                            {
                                // Connect has requested every connection by now. The list is
                                // checked again because OnConnectNode can remove nodes that fail
                                // to connect. If it is empty, success stays false and the finally
                                // block undoes the run.
                                success = TryToUpdateNextNode();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // The first node may already have started the cycle timer, so it is
                        // stopped before the error is shown.
                        if (mCyclicUpdateTimer != null)
                        {
                            mCyclicUpdateTimer.Stop();
                        }
                        string message = "Error occurred while trying to start diagnosis update!";
                        ShowAndLogUnknownError(ex, message);
                    }
                    finally
                    {
                        // When nothing was started, dialogs and connections are put back.
                        // TryToUpdateNextNode may already have run Finish, for example in a
                        // non-cyclic run whose list holds no device node. Finish raises Finished
                        // and sets mIsFinishedCompletely, so here only mIsActive is cleared and
                        // nothing is restored twice.
                        if (!success)
                        {
                            if (!mIsFinishedCompletely)
                            {
                                RestoreAfterError();
                            }
                            mIsActive = false;
                        }
                    }
                }
            }

            return success;
        }

        private void DisablePrivateDialogs(ArrayList nodesToUpdate)
        {
            // A fresh record is started for the nodes whose dialogs this run turns off, so that
            // EnablePrivateDialogs later turns on exactly those.
            mNodesWithPrivateDialogsEnabledBeforeScan = new List<IPACTwareProjectNode>();
            foreach (IPACTwareProjectNode node in nodesToUpdate)
            {
                DisablePrivateDialogs(node);
            }
        }

        /// <summary>
        /// Walks up the first-parent chain before handling the node itself, so the ancestors of a
        /// device are disabled as well. A node is recorded only if its dialogs were still enabled.
        /// An ancestor shared by two devices is therefore recorded once, because the second visit
        /// finds its flag already false.
        /// </summary>
        private void DisablePrivateDialogs(IPACTwareProjectNode projectNode)
        {
            if (projectNode.Parents.Count > 0)
            {
                IPACTwareProjectNode parentNode = projectNode.Parents.Item(GlobalConstants.ONE_BASED_INDEX);
                if (parentNode != null)
                {
                    DisablePrivateDialogs(parentNode);
                }
            }

            if (projectNode != null && projectNode.PrivateDialogsEnabled)
            {
                mNodesWithPrivateDialogsEnabledBeforeScan.Add(projectNode);
                projectNode.PrivateDialogsEnabled = false;
            }
        }   

        //Occurs if a device whose device state should be read was read
        public event OnDiagnosisUpdateEventHandler OnDiagnosisUpdate;

        //Occurs after diagnosis was read for all device(s) successfully or if a failure occurred. 
        public event OnDiagnosisUpdateFinishedEventHandler OnDiagnosisUpdateFinished;
        /// <summary>
        /// Raised only when a run ends through CancelDiagnosisUpdate, directly before
        /// OnDiagnosisUpdateFinished.
        /// </summary>
        public event OnDiagnosisUpdateCancelledEventHandler OnDiagnosisUpdateCancelled;

        //Occurs after a cycle of a cyclic diagnosis update ended.
        public event OnDiagnosisUpdateCycleFinishedEventHandler OnDiagnosisUpdateCycleFinished;

        #endregion

        #region "Class methods"

        /// <summary>
        /// Called when the first node of a cycle starts, so the minimum cycle time is measured from
        /// that start. With AutoReset false the timer raises Elapsed once per cycle, on a
        /// thread-pool thread. A minCycleTime of zero or less makes the Interval setter throw
        /// ArgumentException, which the catch in the calling StartDiagnosisUpdate reports as an
        /// error for the node.
        /// </summary>
        private void SetUpCyclicTimer(int minCycleTime)
        {
            mCyclicUpdateTimer = null;

            mCyclicUpdateTimer = new Timer();
            mCyclicUpdateTimer.Interval = minCycleTime;
            mCyclicUpdateTimer.AutoReset = false;
            mCyclicUpdateTimer.Elapsed += OnNextCyclicUpdate;
            // Both handshake flags are cleared, so the new cycle waits for its own tick and its
            // own end.
            mHasCyclicUpdateTimerAlreadyTicked = false;
            mIsLastCyclicUpdateAlreadyFinished = false;
            mCyclicUpdateTimer.Start();
        }

        /// <summary>
        /// Host collections are indexed from 1, so a collection of three yields Item(1), Item(2)
        /// and Item(3). Null entries are skipped, so the list can be shorter than Count but keeps
        /// the original order.
        /// </summary>
        private ArrayList StoreProjectNodesInArrayList(IPACTwareProjectNodeCollection nodes)
        {
            ArrayList nodesToUpdateAsArrayList = new ArrayList();
            // Note, 'For each ...' does not work with fdt project node collections.
            for (int i = 1; i <= nodes.Count; i++)
            {
                IPACTwareProjectNode projectNode = nodes.Item(i);
                if (projectNode != null)
                {
                    nodesToUpdateAsArrayList.Add(projectNode);
                }
            }
            return nodesToUpdateAsArrayList;
        }

        /// <summary>
        /// Runs on a timer thread when the minimum cycle time has passed. If the node list was
        /// already finished, it starts the next cycle now. Otherwise it only sets the tick flag,
        /// and TryToUpdateNextNode starts the cycle once the last node is done. System.Timers.Timer
        /// swallows exceptions thrown from an Elapsed handler, so both catches here log them.
        /// </summary>
        private void OnNextCyclicUpdate(object sender, ElapsedEventArgs e)
        {
            try
            {
                using (Protect protect = mLock.Protect)
                {
                    modDebug.TraceIn();
                    bool success;
                    try
                    {
                        if (mCyclicUpdateTimer != null)
                        {
                            // The timer fires only once, and SetUpCyclicTimer creates a new one
                            // for the next cycle, so the handler is detached from this one.
                            mCyclicUpdateTimer.Elapsed -= OnNextCyclicUpdate;
                        }

                        if (mIsLastCyclicUpdateAlreadyFinished)
                        {
                            mNextNodeToUpdate = 0;
                            success = StartNewCycle();
                            // A new cycle that finds no device node to start cancels the whole
                            // scan.
                            if (!success)
                            {
                                ((IPACTwareDiagnosis)this).CancelDiagnosisUpdate();
                            }
                        }
                        else
                        {
                            // The list is still being worked on. The flag lets TryToUpdateNextNode
                            // start the next cycle as soon as the last node has answered.
                            mHasCyclicUpdateTimerAlreadyTicked = true;
                        }

                    }
                    catch (Exception ex)
                    {
                        // After an error the run ends without Finish. Finished is raised with
                        // false, and RestoreAfterError puts dialogs and connections back.
                        string message = "Error occurred during cyclic diagnosis update!";
                        ShowAndLogUnknownError(ex, message);
                        if (OnDiagnosisUpdateFinished != null)
                        {
                            OnDiagnosisUpdateFinished(this, new OnDiagnosisUpdateFinishedEventArgs(mIPACTwareProjectNodeCollection, false));
                        }
                        mIsActive = false;
                        RestoreAfterError();
                    }
                    modDebug.TraceOut();
                }
            }
            catch (Exception ex)
            {
                string message = "Error occurred during cyclic diagnosis update!";
                ShowAndLogUnknownError(ex, message);
            }
        }

        /// <summary>
        /// Starts the diagnosis state update for the given project node.
        /// </summary>
        /// <param name="deviceNode">The project node for whom the diagnosis update should be started.</param>
        /// <param name="isStartNewCycle">Indicates if this update of the update is part of a cycle update.</param>
        /// <returns>True if the diagnosis update of the given project node could be started.</returns>
        private bool StartDiagnosisUpdate(IPACTwareProjectNode3 deviceNode, bool isStartNewCycle)
        {
            // Runs BeforeStartDiagnosisUpdate, obtains an initialised scan component for the node,
            // then asks it to read the state. The answer arrives later through
            // OnDiagnosisUpdateOfScanComponent, so a true return only means the request was
            // accepted. Each failure path returns false after reporting the node through
            // OnDiagnosisUpdate when that event has subscribers, and UpdateNextNode then moves on
            // to the following device.
            IPACTwareDiagnosisKernel scanComponent = null;

            bool success = false;

            try
            {
                if (BeforeStartDiagnosisUpdate != null)
                {
                    BeforeStartDiagnosisUpdate(this, (IPACTwareProjectNode)deviceNode); //throws exception if an unknown error occurred in event handler
                }
            }
            catch (Exception ex)
            {
                string message = string.Format("Unknown error in event BeforeStartDiagnosisUpdate for DTM '{0}'. But try to update diagnosis state anyway.", ((IPACTwareProjectNode)deviceNode).Caption);
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, message + Environment.NewLine + ex.ToString());
            }

            try
            {
                bool scanComponentIsInitialized = false;
                // A node seen before reuses its cached component instead of asking the node again.
                if (mLoadedScanComponents.ContainsKey(deviceNode))
                {
                    //we need to clone the scan component to set its initial state (for example otherwise variable mCancelScan can not be reset and would block further diagnosis update)
                    ICloneable toBeClonedScanComponent = mLoadedScanComponents[deviceNode] as ICloneable;
                    if (toBeClonedScanComponent != null)
                    {
                        scanComponent = toBeClonedScanComponent.Clone() as IPACTwareDiagnosisKernel;
                        // The old instance is unloaded and its handler detached before the clone
                        // is initialised, so only the clone stays attached.
                        UnloadScanComponent(toBeClonedScanComponent as IPACTwareDiagnosisKernel);
                        if (scanComponent != null)
                        {
                            scanComponentIsInitialized = scanComponent.Initialize(deviceNode as IPACTwareProjectNode, mPWBO);
                            if (scanComponentIsInitialized)
                            {
                                // The clone takes the place of the old instance in the cache, so
                                // GetProjectNode finds the node from the active component.
                                mLoadedScanComponents[deviceNode] = scanComponent;
                                scanComponent.OnUpdateDeviceDiagnosisState += OnDiagnosisUpdateOfScanComponent;
                            }
                        }
                    }
                    else
                    {
                        GlobalVariables.PWLog3.Add(this, null,
                                               PACTwareEnumLogTyp.ID_LOG_WARNING,
                                               string.Format(
                                                   "The diagnosis scan component for '{0}' does not implement System.ICloneable. Implementing this interface is recomended to improve performance (no redundant registry access and avoid reflection overhead) and to ensure a safely working scan component.",
                                                   ((IPACTwareProjectNode)deviceNode).Caption));
                        // Without ICloneable, the cached instance is initialised again in place.
                        scanComponent = mLoadedScanComponents[deviceNode] as IPACTwareDiagnosisKernel;
                        if (scanComponent != null)
                        {
                            scanComponentIsInitialized = scanComponent.Initialize(deviceNode as IPACTwareProjectNode, mPWBO);
                            if (scanComponentIsInitialized)
                            {
                                // Removing the handler first keeps exactly one subscription,
                                // because removing a delegate that is not attached does nothing in
                                // C#.
                                scanComponent.OnUpdateDeviceDiagnosisState -= OnDiagnosisUpdateOfScanComponent;
                                scanComponent.OnUpdateDeviceDiagnosisState += OnDiagnosisUpdateOfScanComponent;
                            }
                        }
                    }
                }
                else
                {
                    // First use of a node: only a node implementing IPACTwareProjectNodeDiagnosis2
                    // can hand out a component. Any other node leaves it null and is reported
                    // NOT_SUPPORTED below.
                    IPACTwareProjectNodeDiagnosis2 extendedDeviceNode = deviceNode as IPACTwareProjectNodeDiagnosis2;
                    if (extendedDeviceNode != null)
                    {
                        scanComponent = extendedDeviceNode.GetDiagnosisKernel();
                    }
                    if (scanComponent != null)
                    {
                        scanComponentIsInitialized = scanComponent.Initialize(deviceNode as IPACTwareProjectNode, mPWBO);
                        if (scanComponentIsInitialized)
                        {
                            // The component is cached only after a successful Initialize, so a
                            // node whose component failed is asked again on its next turn.
                            mLoadedScanComponents.Add(deviceNode, scanComponent); //the node is the key
                            scanComponent.OnUpdateDeviceDiagnosisState += OnDiagnosisUpdateOfScanComponent;
                            //for synchronous updates PWBO should be used (we would have the same event handler then for both update types
                            //which would lead to redundant code),
                            //but it is too slow and would lead to problems with the GUI.
                        }
                    }
                }
                //call diagnosis method of corresponding scan component
                if (scanComponent != null && scanComponentIsInitialized != false)
                {
                    // The cycle timer and the start time are set before the request, so the
                    // measured cycle includes the wait for this node.
                    if (isStartNewCycle)
                    {
                        SetUpCyclicTimer(mMinCycleTime);
                        mCycleStartTime = DateTime.Now;
                    }
                    // The response timer is armed before the request is sent, so its wait covers
                    // the whole request.
                    if (mMaxResponseWaitTime > 0)
                    {
                        InitializeAndStartResponseWaitTimer();
                    }
                    success = scanComponent.UpdateDeviceDiagnosis();
                    if (success)
                    {
                        // Kept so that Finish and the timeout handler can cancel the component
                        // that is still working.
                        mCurrentActiveScanComponent = scanComponent;
                    }
                    else //send event that update failed (for example technology type can not be identified)
                    {
                        //stop response wait timer
                        ResetResponseWaitTimer();

                        mCurrentActiveScanComponent = null;
                        // DIAGNOSIS_PASSIVE is the state this class reports when a component
                        // refuses or times out. NOT_SUPPORTED is used when no component
                        // could be set up.
                        DiagnosisUpdateOfCurrentNodeFailed(deviceNode, PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE);
                    }
                }
                else
                {
                    DiagnosisUpdateOfCurrentNodeFailed(deviceNode, PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED);
                }
                //There is no synchronous method for updating the device state: only events for asynchronous updates can be used. A (global) FDT error occurs for synchrounus calls:
                //"Method is not yet "Running" status" by calling Connection.Services. We do not get the error when creating the connection or accessing the channels.
            }
            catch (Exception e)
            {
                string message = string.Format("Error occurred while trying to start diagnosis update for DTM '{0}'!", (deviceNode as IPACTwareProjectNode).Caption);
                ShowAndLogUnknownError(e, message);

                // Unlike DiagnosisUpdateOfCurrentNodeFailed, an exception reports the node with
                // TimeStamp DateTime.MinValue instead of the current time.
                if (OnDiagnosisUpdate != null)
                {
                    IPACTwareProjectNodeDiagnosis deviceNodeAsIPACTwareProjectNodeDiagnosis = deviceNode as IPACTwareProjectNodeDiagnosis;
                    deviceNodeAsIPACTwareProjectNodeDiagnosis.State = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;
                    deviceNodeAsIPACTwareProjectNodeDiagnosis.TimeStamp = DateTime.MinValue;
                    mSuccess = false; //possible race condition
                    OnDiagnosisUpdate(this, new OnDiagnosisUpdateEventArgs(deviceNodeAsIPACTwareProjectNodeDiagnosis, mSuccess,
                                                                         deviceNodeAsIPACTwareProjectNodeDiagnosis.State, deviceNodeAsIPACTwareProjectNodeDiagnosis.TimeStamp));
                }
            }

            return success;
        }

        /// <summary>
        /// Writes the given state and the current time onto the node and raises OnDiagnosisUpdate
        /// with success false. The write to the node and the change of mSuccess both happen only
        /// when OnDiagnosisUpdate has a subscriber.
        /// </summary>
        private void DiagnosisUpdateOfCurrentNodeFailed(IPACTwareProjectNode3 deviceNode, PACTwareEnumProjectNodeDiagnosisState diagnosisState)
        {
            if (OnDiagnosisUpdate != null)
            {
                IPACTwareProjectNodeDiagnosis deviceNodeAsIPACTwareProjectNodeDiagnosis = deviceNode as IPACTwareProjectNodeDiagnosis;
                deviceNodeAsIPACTwareProjectNodeDiagnosis.State = diagnosisState;
                deviceNodeAsIPACTwareProjectNodeDiagnosis.TimeStamp = DateTime.Now;
                mSuccess = false; //possible race condition
                OnDiagnosisUpdate(this, new OnDiagnosisUpdateEventArgs(deviceNodeAsIPACTwareProjectNodeDiagnosis, mSuccess,
                                                                     deviceNodeAsIPACTwareProjectNodeDiagnosis.State, deviceNodeAsIPACTwareProjectNodeDiagnosis.TimeStamp));
            }
        }

        /// <summary>
        /// Cancelled runs pass true, which adds OnDiagnosisUpdateCancelled before Finished.
        /// </summary>
        private void FinishDiagnosisScan(bool isCancelled)
        {
            Finish(isCancelled);
        }

        /// <summary>
        /// Can be entered several times in one run: from TryToUpdateNextNode or
        /// CancelDiagnosisUpdate, and again from OnDisconnectNode once the last disconnect has
        /// reported. The cleanup steps run on every pass, while mIsFinishedCompletely lets only the
        /// first pass reset the state and raise the events.
        /// </summary>
        private void Finish(bool isCancelled)
        {
            try
            {
                UnloadCyclicUpdateTimer();

                // Cancel is needed for the case that an error occured during the diagnosis update of the last device.
                // Otherwise UpdateTermIsActive will be true until the next diagnosis update.
                if (mCurrentActiveScanComponent != null)
                {
                    // The component is cancelled first and then detached, so no answer of the
                    // finished run reaches OnDiagnosisUpdateOfScanComponent.
                    mCurrentActiveScanComponent.Cancel();
                    // deregister event handler to avoid duplicated event calls if next StartUpdateDiagnosis is made before the event was processed by PACTware
                    mCurrentActiveScanComponent.OnUpdateDeviceDiagnosisState -= OnDiagnosisUpdateOfScanComponent;
                }

                // Clearing the connecting node makes OnConnectNode ignore connect results that
                // arrive after the run ended.
                if (mCurrentConnectingNode != null)
                {
                    mCurrentConnectingNode = null;
                }


                // Disconnecting starts with the head of mNodesToDisconnect, and OnDisconnectNode
                // hands over the remaining entries.
                Disconnect();
                if (!mIsFinishedCompletely)
                {
                    ResetClassVariablesAndNotifyListeners(isCancelled);
                }                
            }
            catch (Exception ex)
            {
                // Even when cleanup fails, listeners still get their events and the run is marked
                // inactive.
                string message = "Error occurred while trying to finish diagnosis scan!";
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, message + Environment.NewLine + ex.ToString());
                ResetClassVariablesAndNotifyListeners(isCancelled);
            }
        }    

        /// <summary>
        /// The flags are cleared before the events are raised, so IsActive already reports false
        /// while listeners handle them. mSuccess is reset only after Finished has carried the
        /// result of this run. Any exception, including one thrown by a listener, is rethrown
        /// wrapped.
        /// </summary>
        private void ResetClassVariablesAndNotifyListeners(bool isCancelled)
        {
            try
            {
                mIsFinishedCompletely = true;
                mIsActive = false;
                mIsCyclicUpdate = false;
                mIsLastCyclicUpdateAlreadyFinished = false;

                EnablePrivateDialogs();
                mNodesWithPrivateDialogsEnabledBeforeScan.Clear();

                // Cancelled comes first, so a listener sees the cancel before the general end of
                // the run.
                if (isCancelled && OnDiagnosisUpdateCancelled != null)
                {
                    OnDiagnosisUpdateCancelled(this, new OnDiagnosisUpdateCancelledEventArgs(mIPACTwareProjectNodeCollection));
                }

                if (OnDiagnosisUpdateFinished != null)
                {
                    OnDiagnosisUpdateFinished(this, new OnDiagnosisUpdateFinishedEventArgs(mIPACTwareProjectNodeCollection, mSuccess));
                }

                mSuccess = true;
            }
            catch (Exception ex)
            {
                throw new Exception("Fatal error occurred while trying to finish diagnosis scan!", ex);
            }
        }

        /// <summary>An error ended the run outside Finish: the private dialogs are enabled again and the nodes the scan
        /// connected are disconnected, without a second finished event.</summary>
        private void RestoreAfterError()
        {
            // Set first, so that a Finish reached later in this run, for example from
            // OnDisconnectNode after the disconnect started below, does not raise the events
            // again.
            mIsFinishedCompletely = true;
            EnablePrivateDialogs();
            mNodesWithPrivateDialogsEnabledBeforeScan.Clear();
            Disconnect();
        }

        /// <summary>
        /// Turns dialogs back on only for the nodes that DisablePrivateDialogs recorded, so nodes
        /// that had them off before the run stay off.
        /// </summary>
        private void EnablePrivateDialogs()
        {
            foreach (IPACTwareProjectNode projectNode in mNodesWithPrivateDialogsEnabledBeforeScan)
            {
                projectNode.PrivateDialogsEnabled = true;
            }
        }

        /// <summary>
        /// Receives the answer of a component. Answers that arrive after a cancel, or after the
        /// response wait timer expired, are dropped because that node has already been handled.
        /// Otherwise the timer is stopped, the sender is detached, the state and timestamp are
        /// copied onto the node, the arguments are forwarded unchanged, and the next device is
        /// started.
        /// </summary>
        private void OnDiagnosisUpdateOfScanComponent(object sender, IOnDiagnosisUpdateEventArgs e)
        {
            using (Protect protect = mLock.Protect)
            {
                modDebug.TraceIn();
                try
                {
                    if (!mIsCanceled && !mIsResponseWaitTimeElapsed)
                    {
                        ResetResponseWaitTimer();
                        IPACTwareDiagnosisKernel scanComponent = sender as IPACTwareDiagnosisKernel;
                        if (scanComponent != null)
                        {
                            //Der Handler sollte schon freigegeben worden sein
                            scanComponent.OnUpdateDeviceDiagnosisState -= OnDiagnosisUpdateOfScanComponent;
                        }
                        if (OnDiagnosisUpdate != null)
                        {
                            // The node is updated only when someone listens, the same as in
                            // DiagnosisUpdateOfCurrentNodeFailed.
                            e.Node.State = e.State;
                            e.Node.TimeStamp = e.TimeStamp;
                            OnDiagnosisUpdate(this, e);
                        }
                        // Its return value is not used, because TryToUpdateNextNode itself
                        // finishes the run, ends the cycle or cancels.
                        TryToUpdateNextNode();
                    }
                }
                catch (Exception ex)
                {
                    string message = string.Format("Error occured in OnDiagnosisUpdateOfScanComponent of '{0}'.", GetType().FullName);
                    ShowAndLogUnknownError(ex, message);
                    // An error here ends the run directly: Finished is raised with false and
                    // RestoreAfterError puts dialogs and connections back.
                    if (OnDiagnosisUpdateFinished != null)
                    {
                        OnDiagnosisUpdateFinished(this, new OnDiagnosisUpdateFinishedEventArgs(mIPACTwareProjectNodeCollection, false));
                    }
                    mIsActive = false;
                    RestoreAfterError();
                }

                modDebug.TraceOut();
            }
        }

        /// <summary>
        /// Decides what follows a node that answered or failed, and returns true when another node
        /// was started. In a non-cyclic run the next device is started, or Finish runs when none is
        /// left. In a cyclic run, reaching the end of the list ends the cycle. The next cycle
        /// starts at once only if the cycle timer has already ticked; otherwise OnNextCyclicUpdate
        /// starts it later.
        /// </summary>
        private bool TryToUpdateNextNode()
        {
            bool success = false;
            try
            {
                //should cyclic update be made?
                if (mIsCyclicUpdate)
                {
                    if (mNextNodeToUpdate < mNodesToUpdate.Count)
                    {
                        // Index 0 means this is the first node of a cycle, so the cycle timer is
                        // set up when it starts.
                        bool isStartNewCycle = mNextNodeToUpdate == 0 ? true : false;
                        success = UpdateNextNode(isStartNewCycle);
                    }

                    // success is also false when the index was already past the end. Example: with
                    // three nodes and index 3, UpdateNextNode is not called and the cycle counts
                    // as finished.
                    if (!success) //end of cycle reached
                    {
                        CurrentCycleFinished();
                        // Example with a 5000 ms minimum: a cycle that ends at 8000 ms finds the
                        // tick flag set and restarts now. A cycle that ends at 2000 ms leaves the
                        // restart to OnNextCyclicUpdate at 5000 ms.
                        if (mHasCyclicUpdateTimerAlreadyTicked)
                        {
                            success = StartNewCycle();
                            if (!success) //did not find next device to update, so cancel diagnosis scan
                            {
                                ((IPACTwareDiagnosis)this).CancelDiagnosisUpdate();
                            }
                        }
                    }
                }
                else  //do not repeat update
                {
                    if (mNextNodeToUpdate < mNodesToUpdate.Count)
                    {
                        success = UpdateNextNode(false);
                        if (!success) //did not find next device to update, so cancel diagnosis scan
                        {
                            // A non-cyclic run ends normally, not as cancelled, when the remaining
                            // nodes hold no device that can be started.
                            FinishDiagnosisScan(false);
                        }
                    }
                    else
                    {
                        FinishDiagnosisScan(false);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any unexpected error ends the run as cancelled.
                string message = string.Format("Error occurred while trying to update diagnosis state! Reading device state(s) is being cancelled.");
                ShowAndLogUnknownError(ex, message);
                ((IPACTwareDiagnosis)this).CancelDiagnosisUpdate();
            }
            return success;
        }

        /// <summary>
        /// Marks the end of the node list for the handshake with the cycle timer and reports the
        /// duration of the cycle in milliseconds. Example: a start at 10:00:00.000 and an end at
        /// 10:00:03.250 give 3250. Before any cycle has started, mCycleStartTime is
        /// DateTime.MinValue and 0 is reported. A duration too large for an int makes
        /// Convert.ToInt32 throw OverflowException, which is logged as a warning, and 0 is reported
        /// then as well.
        /// </summary>
        private void CurrentCycleFinished()
        {
            mIsLastCyclicUpdateAlreadyFinished = true;
            mCycleFinishTime = DateTime.Now;

            if (OnDiagnosisUpdateCycleFinished != null && OnDiagnosisUpdateCycleFinished != null)
            {
                int timeForLastCycle = 0;
                try
                {
                    if (mCycleStartTime > DateTime.MinValue)
                    {
                        timeForLastCycle = Convert.ToInt32((mCycleFinishTime - mCycleStartTime).TotalMilliseconds);
                    }
                }
                catch(Exception e)
                {
                    string message = string.Format("Error occurred on calculating diagnostic scan cycle time. Cycle start time={0}, cycle finish time={1}.\n{2}", mCycleStartTime.ToString(), mCycleFinishTime.ToString(), e.ToString());
                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_WARNING, message);
                }

                OnDiagnosisUpdateCycleFinished(this, new OnDiagnosisUpdateCycleFinishedEventArgs(mIPACTwareProjectNodeCollection, mMinCycleTime, timeForLastCycle, true));
            }
        }

        /// <summary>
        /// Rewinds to the first node and starts it as the first node of a new cycle. false means
        /// that no device node in the list could be started.
        /// </summary>
        private bool StartNewCycle()
        {
            bool success = false;
            mNextNodeToUpdate = 0;
            success = UpdateNextNode(true);
            return success;
        }

        /// <summary>
        /// Get next node and start its diagnosis update
        /// </summary>
        /// <param name="isStartNewCycle">Indicates if this update is part of a cyclic update that is 
        /// the first action of a new cycle. TimeStamp is reset for new cycles.</param>
        private bool UpdateNextNode(bool isStartNewCycle)
        {
            // Tries device nodes in list order until one starts. A node that fails is reported
            // inside StartDiagnosisUpdate and skipped, and false is returned once the list is
            // exhausted. Example: with [Dev1, Dev2] where Dev1 offers no component, Dev1 is
            // reported NOT_SUPPORTED and Dev2 is started in the same call.
            bool success = false;
            IPACTwareProjectNode3 deviceNodeToUpdateDiagnosisState = null;

            try
            {
                if (isStartNewCycle)
                {
                    mNextNodeToUpdate = 0;
                }

                while (mNextNodeToUpdate < mNodesToUpdate.Count)
                {
                    deviceNodeToUpdateDiagnosisState = GetNextDeviceNodeToUpdate(ref mNextNodeToUpdate, mNodesToUpdate);
                    // No device is left after the index, so the loop ends with success false.
                    if (deviceNodeToUpdateDiagnosisState == null)
                    {
                        break;
                    }
                    success = StartDiagnosisUpdate(deviceNodeToUpdateDiagnosisState, isStartNewCycle);
                    if (deviceNodeToUpdateDiagnosisState != null && success)
                    {
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception stops cyclic mode entirely and marks the run inactive. The failing
                // node, if one is known, is reported DIAGNOSIS_PASSIVE with TimeStamp
                // DateTime.MinValue.
                if (mCyclicUpdateTimer != null)
                {
                    mCyclicUpdateTimer.Stop();
                    mCyclicUpdateTimer = null;
                    mIsCyclicUpdate = false;
                    mHasCyclicUpdateTimerAlreadyTicked = false;
                    mIsLastCyclicUpdateAlreadyFinished = false;
                }

                string message =
                    string.Format("Error occurred while trying to update diagnosis state!");
                ShowAndLogUnknownError(ex, message);
                if (OnDiagnosisUpdate != null)
                {
                    IPACTwareProjectNodeDiagnosis node =
                        deviceNodeToUpdateDiagnosisState as IPACTwareProjectNodeDiagnosis;
                    PACTwareEnumProjectNodeDiagnosisState state = PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE;
                    DateTime timeStamp = DateTime.MinValue;
                    if (node != null)
                    {
                        node.State = state;
                        node.TimeStamp = timeStamp;
                    }

                    // If the failure came before any node was found, the event carries a null
                    // node.
                    OnDiagnosisUpdate(this, new OnDiagnosisUpdateEventArgs(node, false, state, timeStamp));
                }
                mIsActive = false;
            }

            return success;
        }

        /// <summary>
        /// Example: for [Comm, Dev1, Gateway, Dev2], where only Dev1 and Dev2 have type ID_DEVICE,
        /// index 0 returns Dev1 and sets the index to 2. The next call returns Dev2 and sets it to
        /// 4, after which the callers' loops stop. Errors are logged and shown, and null is
        /// returned.
        /// </summary>
        private IPACTwareProjectNode3 GetNextDeviceNodeToUpdate(ref int nextNodeToUpdate, ArrayList nodesToUpdate)
        {
            IPACTwareProjectNode3 nodeToUpdateDiagnosisState = null;

            try
            {
                // Only nodes of type ID_DEVICE are read. When none is left, the method returns
                // null and nextNodeToUpdate is left unchanged.
                for (int i = nextNodeToUpdate; i < nodesToUpdate.Count; i++)
                {
                    IPACTwareProjectNode3 projectNode = nodesToUpdate[i] as IPACTwareProjectNode3;

                    if (projectNode != null && IsNodeDeviceDtm(projectNode))
                    {
                        nodeToUpdateDiagnosisState = projectNode;
                        // The index points after the returned node, so the next search does not
                        // return it again.
                        nextNodeToUpdate = i + 1;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                string message = "Error while trying to get next device node to update. Check method GetNextDeviceNodeToUpdate of class ScanManager.";
                ShowAndLogUnknownError(e, message);
                nodeToUpdateDiagnosisState = null;
            }
            return nodeToUpdateDiagnosisState;
        }

        /// <summary>
        /// Only the node type ID_DEVICE counts, so nodes of any other type in the list are passed
        /// over.
        /// </summary>
        private bool IsNodeDeviceDtm(IPACTwareProjectNode3 projectNode)
        {
            bool isDeviceNode = false;

            if (((IPACTwareProjectNode)projectNode).Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE)
            {
                isDeviceNode = true;
            }

            return isDeviceNode;
        }

        /// <summary>
        /// Reverse lookup from a component to its cache key, comparing every entry by reference. It
        /// returns null when the component is not cached, or when it is null; the timeout handler
        /// then reports nothing.
        /// </summary>
        private IPACTwareProjectNode GetProjectNode(IPACTwareDiagnosisKernel scanComponent)
        {
            IPACTwareProjectNode projectNode = null;
            try
            {
                foreach (IPACTwareProjectNode3 node in mLoadedScanComponents.Keys)
                {
                    if (mLoadedScanComponents[node] == scanComponent)
                    {
                        projectNode = node as IPACTwareProjectNode;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                throw new Exception("Error while trying to get the project node of its scan component!", e);
            }
            return projectNode;
        }

        /// <summary>
        /// Returns, in list order, the nodes that are connected neither online nor offline, and
        /// refills mNodesToDisconnect for them. Any failure is rethrown wrapped;
        /// StartDiagnosisUpdate catches it and undoes the run.
        /// </summary>
        private ArrayList GetNodesToConnect(ArrayList nodesToUpdate)
        {
            ArrayList nodesToConnect = new ArrayList();

            try
            {
                // The list is cleared so that entries from the previous run are not disconnected
                // again.
                mNodesToDisconnect.Clear();
                for (int i = 0; i < nodesToUpdate.Count; i++)
                {
                    IPACTwareProjectNode node = nodesToUpdate[i] as IPACTwareProjectNode;

                    if (!IsNodeConnected(node))
                    {
                        nodesToConnect.Add(node);

                        //we need the parent nodes to be able to disconnect them later(this should happen
                        //in the right order: children nodes first)
                        AddNodeToDisconnectList(node, ref mNodesToDisconnect);
                    }
                }
            }
            catch (Exception ex)
            {
                string message = "Error occurred while trying to connect DTMs whose device state should be read!";
                throw new Exception(message, ex);
            }

            return nodesToConnect;
        }

        /// <summary>
        /// Connects the given project node and then the remaining project nodes to connect.
        /// </summary>
        /// <remarks>Nodes are connected as the OnConnectNodeEvent method of this class is called.</remarks>
        /// <param name="projectNode"></param>
        /// <returns>True if project nodes could be connected.</returns>
        private bool Connect(IPACTwareProjectNode projectNode)
        {
            // Requests the connections one after another by recursion. Each call records the node
            // in mCurrentConnectingNode, removes it from mNodesToConnect and asks the project to
            // connect it, until the list is empty. The results come back through OnConnectNode. A
            // null node raises NullReferenceException, and every error is rethrown wrapped.
            bool result = false;
            try
            {
                if (projectNode != null)
                {
                    mCurrentConnectingNode = projectNode;

                    string nodeID = ((IPACTwareDescriptor)projectNode).id;
                    // The node is removed before the next recursive step reads index 0, otherwise
                    // the same node would be requested again.
                    mNodesToConnect.Remove(projectNode);
                    mPWBO.Project().ConnectNode(nodeID, false);
                    if (mNodesToConnect.Count > 0)
                    {
                        Connect(mNodesToConnect[0] as IPACTwareProjectNode);
                    }
                }
                else
                {
                    throw new NullReferenceException("Error: The project node that should be connected is null!");
                }
            }
            catch (Exception e)
            {
                throw new Exception("Error while trying to connect DTM for diagnosis update!", e);
            }
            return result;
        }

        /// <summary>
        /// Adds the topmost unconnected ancestor of an unconnected node. The walk climbs the first
        /// parents while they are unconnected and adds the last one below a connected parent, or
        /// the root when no ancestor is connected. Example: device D under unconnected gateway G
        /// under connected master M adds G, not D, and a second device under G adds nothing new. A
        /// connected node adds nothing.
        /// </summary>
        private void AddNodeToDisconnectList(IPACTwareProjectNode projectNode, ref ArrayList nodesToDisconnect)
        {
            try
            {
                if (!IsNodeConnected(projectNode))
                {
                    if (projectNode.Parents.Count > 0)
                    {
                        IPACTwareProjectNode parentNode = projectNode.Parents.Item(GlobalConstants.ONE_BASED_INDEX);
                        if (parentNode != null)
                        {
                            if (!IsNodeConnected(parentNode))
                            {
                                AddNodeToDisconnectList(parentNode, ref nodesToDisconnect);
                            }
                            else if (!nodesToDisconnect.Contains(projectNode))
                            {
                                nodesToDisconnect.Add(projectNode);
                            }
                        }
                    }
                    else if (!nodesToDisconnect.Contains(projectNode))
                    {
                        nodesToDisconnect.Add(projectNode);
                    }
                }
            }
            catch (Exception e)
            {
                string message =
                    string.Format("Error: Could not connect parent DTM(s) of DTM '{0}'.", projectNode.Caption);
                throw new Exception(message, e);
            }
        }

        /// <summary>
        /// Connected online and connected offline both count as connected, and null counts as not
        /// connected.
        /// </summary>
        private static bool IsNodeConnected(IPACTwareProjectNode projectNode)
        {
            return projectNode != null &&
                   (projectNode.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDONLINE ||
                    projectNode.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_CONNECTEDOFFLINE);
        }

        /// <summary>
        /// Hands the first entry of mNodesToDisconnect to the overload that takes a node, and
        /// returns false for an empty list. Errors are logged but not rethrown, so Finish and
        /// RestoreAfterError carry on.
        /// </summary>
        private bool Disconnect()
        {
            bool success = false;
            try
            {
                if (mNodesToDisconnect != null && mNodesToDisconnect.Count > 0)
                {
                    IPACTwareProjectNode projectNodeToDisconnect = mNodesToDisconnect[0] as IPACTwareProjectNode;
                    success = Disconnect(projectNodeToDisconnect);
                }
                else
                {
                    success = false;
                }
            }
            catch (Exception e)
            {
                string message = string.Format("Error while trying to disconnect the DTMs!");
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR,
                                           message + Environment.NewLine + e.ToString());
                success = false;
            }
            return success;
        }

        /// <summary>
        /// Gets the parent communication DTM of the node the collection of project nodes is refering to.
        /// </summary>
        /// <remarks>The search is recursive. First the direct parent node for the device is queried. If it 
        /// is a bus master then return this node, otherwise we test the parent node's parent DTM and so on until
        /// we find a communication DTM (bus master) and return this DTM.</remarks>
        /// <param name="parentNodeCollection">Project node collection of parent nodes.</param>
        /// <returns>The parent communication DTM project node.</returns>
        private IPACTwareProjectNode GetParentCommDTM(IPACTwareProjectNodeCollection parentNodeCollection)
        {
            // Climbs the first-parent chain to the first parent whose object pointer is an
            // IDtmChannel. That parent is returned if GetChannels gives a result; otherwise null
            // is returned without climbing further. The pointer is released after the check. An
            // empty collection yields null, and a null first parent throws.
            IPACTwareProjectNode projectNode = null;
            if (parentNodeCollection.Count > 0)
            {
                IPACTwareProjectNode parentNode = parentNodeCollection.Item(GlobalConstants.ONE_BASED_INDEX);
                if (parentNode != null)
                {
                    IDtmChannel connection = parentNode.GetObjectPointer() as IDtmChannel;
                    if (connection != null)
                    {
                        //We compare type by trying to get the communication channel.
                        if (connection.GetChannels() != null)
                        {                            
                            projectNode = parentNode;
                        }
                        parentNode.ReleaseObjectPointer();
                    }
                    else
                    {
                        projectNode = GetParentCommDTM(parentNode.Parents);
                    }
                }
                else
                {
                    throw new Exception("Error on casting as IPACTwareProjectNode");
                }
            }
            return projectNode;
        }

        /// <summary>
        /// Removes every brace, so "{12AB}" becomes "12AB". An empty string is returned as it is.
        /// </summary>
        private string RemoveBraces(string oldString)
        {
            string newString = oldString;
            //remove braces from id:
            if (newString != string.Empty)
            {
                newString = newString.Replace("{", string.Empty);
                newString = newString.Replace("}", string.Empty);
            }
            return newString;
        }

        #endregion


        #region "IDisposable and IPACTwareDescriptor interface implementation"

        /// <summary>
        /// Stops the cycle timer, unloads every cached component and detaches the three event sinks
        /// that the constructor registered. The cache field is left null afterwards.
        /// </summary>
        void IDisposable.Dispose()
        {
            UnloadCyclicUpdateTimer();
            UnloadAllScanComponents();

            mLoadedScanComponents = null;

            if (mProgramParameter != null)
            {
                mProgramParameter.RemoveEventSink(this);
            }

            if (mPWBO != null)
            {
                ((IPACTwareAction)mPWBO).RemoveEventSink((IPACTwareActionEvents)this);
                if (mPWBO.Project() != null)
                {
                    IPACTwareProject3 project = (IPACTwareProject3)mPWBO.Project();
                    project.RemoveEventSink3(this);
                }
            }
        }

        /// <summary>
        /// Stops and disposes the cycle timer so it starts no further interval. It does nothing
        /// when no timer exists.
        /// </summary>
        private void UnloadCyclicUpdateTimer()
        {
            if (mCyclicUpdateTimer != null)
            {
                mCyclicUpdateTimer.Stop();
                mCyclicUpdateTimer.Dispose();
                mCyclicUpdateTimer = null;
            }
        }

        /// <summary>
        /// The finally block empties the cache even when an Unload throws, so later runs fetch
        /// fresh components; the exception still reaches the caller.
        /// </summary>
        private void UnloadAllScanComponents()
        {
            try
            {
                foreach (var diagnosisScanComponent in mLoadedScanComponents.Values)
                {
                    UnloadScanComponent((IPACTwareDiagnosisKernel)diagnosisScanComponent);
                }
            }
            finally
            {
                mLoadedScanComponents.Clear();
            }
        }

        /// <summary>
        /// Unloads the component and detaches this class's handler from it. null is ignored.
        /// </summary>
        private void UnloadScanComponent(IPACTwareDiagnosisKernel scanComponent)
        {
            if (scanComponent != null)
            {
                scanComponent.Unload();
                scanComponent.OnUpdateDeviceDiagnosisState -= OnDiagnosisUpdateOfScanComponent;
            }
        }

        /// <summary>
        /// The descriptor id is the runtime type name, PWDiagnosisScanManager.ScanManager for this
        /// class.
        /// </summary>
        string IPACTwareDescriptor.id
        {
            get { return GetType().ToString(); }
        }

        PACTwareEnumObjectTyp IPACTwareDescriptor.typ
        {
            get { return PACTwareEnumObjectTyp.ID_OTHERS; }
        }

        string IPACTwareDescriptor.version
        {
            //PACTware 4.0
            get { return GlobalConstants.CVERSION; }
        }

        #endregion

        #region "Response wait timer"

        /// <summary>
        /// Runs on a timer thread when the active component has not answered within
        /// mMaxResponseWaitTime. The elapsed flag is set first, so a late answer is dropped. The
        /// component is detached before Cancel, so nothing it raises reaches this class. Its node
        /// is then reported DIAGNOSIS_PASSIVE and the scan continues with the next device. After a
        /// cancel, only the flag is set.
        /// </summary>
        private void OnResponseWaitTimeElapsed(object sender, ElapsedEventArgs e)
        {
            using (Protect protect = mLock.Protect)
            {
                modDebug.TraceIn();
                try
                {
                    mIsResponseWaitTimeElapsed = true;
                    if (!mIsCanceled)
                    {
                        if(mResponseWaitTimer != null)
                        {
                            mResponseWaitTimer.Stop();
                        }

                        if(mCurrentActiveScanComponent != null)
                        {
                            mCurrentActiveScanComponent.OnUpdateDeviceDiagnosisState -= OnDiagnosisUpdateOfScanComponent;
                            mCurrentActiveScanComponent.Cancel();
                        }

                        // The node is found through the component cache. If the component is null
                        // or no longer cached, no report is made, and the scan still moves on.
                        IPACTwareProjectNode3 projectNode = GetProjectNode(mCurrentActiveScanComponent) as IPACTwareProjectNode3;
                        if (projectNode != null)
                        {
                            DiagnosisUpdateOfCurrentNodeFailed(projectNode, PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE);
                        }

                        TryToUpdateNextNode();
                    }                     
                }
                catch (Exception ex)
                {
                    string message = string.Format("Error occured in OnResponseWaitTimeElapsed of '{0}'.", GetType().FullName);
                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, message + Environment.NewLine + ex.ToString());
                    if (OnDiagnosisUpdateFinished != null)
                    {
                        OnDiagnosisUpdateFinished(this, new OnDiagnosisUpdateFinishedEventArgs(mIPACTwareProjectNodeCollection, false));
                    }
                    mIsActive = false;
                    RestoreAfterError();
                }

                modDebug.TraceOut();
            }
        }

        /// <summary>
        /// Stops and drops the current response timer and clears the elapsed flag. This happens
        /// when an answer arrives, when a request is refused, before a new timer is armed, and when
        /// a new project is created.
        /// </summary>
        private void ResetResponseWaitTimer()
        {
            if(mResponseWaitTimer != null)
            {
                mResponseWaitTimer.Stop();
                mResponseWaitTimer.Elapsed -= OnResponseWaitTimeElapsed;
                mResponseWaitTimer = null;
            }
            mIsResponseWaitTimeElapsed = false;
        }

        /// <summary>
        /// A new one-shot timer is created for each request, with an Interval of
        /// mMaxResponseWaitTime in milliseconds; a value of 30000 gives the node 30 seconds.
        /// </summary>
        private void InitializeAndStartResponseWaitTimer()
        {
            ResetResponseWaitTimer();
            mResponseWaitTimer = new Timer();
            mResponseWaitTimer.AutoReset = false;
            mResponseWaitTimer.Interval = mMaxResponseWaitTime;
            mResponseWaitTimer.Elapsed += OnResponseWaitTimeElapsed;
            mIsResponseWaitTimeElapsed = false;
            mResponseWaitTimer.Start();
        }

        #endregion

        #region "IPACTwareProgramParameterEvents interface implementation"

        /// <summary>
        /// Reads the timeout from the parameter pool XML. An empty result restores the default, and
        /// numeric text such as "30000" sets 30000 ms. Non-numeric text makes Convert.ToInt32
        /// throw; the error is shown and the previous value is kept. Zero or less disables the
        /// response wait timer.
        /// </summary>
        void IPACTwareProgramParameterEvents.OnSetParameter(string xmlstream)
        {
            try
            {
                clsXml xmlClass = new clsXml();
                xmlClass.XmlStream = xmlstream;

                string timeoutStr = xmlClass.GetInformation("x:PACTware/x:Parameters/x:DiagnosisScanTimeout/diagnosisScanTimeout",
                                                        null, "");

                if (!string.IsNullOrEmpty(timeoutStr))
                {
                    mMaxResponseWaitTime = Convert.ToInt32(timeoutStr);
                }
                else
                {
                    mMaxResponseWaitTime = GlobalConstants.MAX_RESPONSE_WAIT_TIME_DEFAULT;
                }
            }
            catch (Exception ex)
            {
                string message = string.Format("An unknown error occurred while trying to set diagnosis scan timeout! Please try again.");
                ShowAndLogUnknownError(ex, message);
            }
        }

        bool IPACTwareProgramParameterEvents.SetParameterValid(string xmlstream)
        {
            return true; //currently no parameter is to be validated
        }

        /// <summary>
        /// Adding a node, like removing one, is refused with an information box while the kernel
        /// reports an active diagnosis.
        /// </summary>
        bool IPACTwareProjectEvents3.AddProjectNodeValid(string refid, string parentid, string catalogueid)
        {
            return CheckIsTopologyChangeAllowed();
        }

        /// <summary>
        /// A disconnect requested from outside is refused in the same way, with its own message
        /// text.
        /// </summary>
        bool IPACTwareProjectEvents3.DisconnectNodeValid(string id)
        {
            return CheckIsDisconnectAllowed();
        }

        void IPACTwareProjectEvents3.OnAddProjectNode(string refid, string id, bool success)
        {
        }

        void IPACTwareProjectEvents3.OnChanged(bool changed)
        {
        }

        /// <summary>
        /// Matches a connect result to the node that Connect requested last, either by that node's
        /// own id or, for a failed result, by the id of one of its ancestors. On a match the node
        /// leaves mNodesToConnect. If the connect failed, reported an ancestor or left the node
        /// unconnected, the node also leaves mNodesToUpdate and is reported NOT_SUPPORTED. Results
        /// for other nodes, or while no node is pending, are ignored.
        /// </summary>
        void IPACTwareProjectEvents3.OnConnectNode(string nodeId, bool success)
        {
            IPACTwareProjectNode currentConnectingNode = null;
            if (mCurrentConnectingNode != null)
            {
                try
                {
                    bool isCurrentConnectingNode = ((IPACTwareDescriptor)mCurrentConnectingNode).id.Equals(nodeId);
                    bool isParentNodeIdOfCurrentConnectingNode = !success &&
                                                                 IsNodeIdParentNodeOf(mCurrentConnectingNode, nodeId);
                    if (isCurrentConnectingNode || isParentNodeIdOfCurrentConnectingNode)
                    {
                        currentConnectingNode = mCurrentConnectingNode;
                        mCurrentConnectingNode = null;

                        if (mNodesToConnect.Contains(currentConnectingNode))
                        {
                            mNodesToConnect.Remove(currentConnectingNode);
                        }

                        // A result that reports success can still leave the node unconnected, so
                        // the online state is checked again.
                        if (!success || isParentNodeIdOfCurrentConnectingNode || !IsNodeConnected(currentConnectingNode))
                        {
                            if (mNodesToUpdate.Contains(currentConnectingNode))
                            {
                                mNodesToUpdate.Remove(currentConnectingNode);
                            }

                            DiagnosisUpdateOfCurrentNodeFailed((IPACTwareProjectNode3)currentConnectingNode,
                                                               PACTwareEnumProjectNodeDiagnosisState.
                                                                   NOT_SUPPORTED);
                        }
                    }
                }
                catch (Exception e)
                {
                    string message = string.Format("Error occurred while trying to connect DTM!"); ;
                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, message + Environment.NewLine + e.ToString());

                    if (currentConnectingNode != null)
                    {
                        DiagnosisUpdateOfCurrentNodeFailed((IPACTwareProjectNode3)currentConnectingNode,
                            PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED);
                    }
                }
            }
        }

        /// <summary>
        /// Compares the id with each node on the first-parent chain. Example: for D under G under
        /// M, the id of M is found on the second step. The node's own id is never compared.
        /// </summary>
        private bool IsNodeIdParentNodeOf(IPACTwareProjectNode projectNode, string parentNodeIdToCheck)
        {
            bool isParentNodeIdOfCurrentConnectingNode = false;
            if (projectNode.Parents.Count > 0)
            {
                IPACTwareProjectNode parentNode = projectNode.Parents.Item(GlobalConstants.ONE_BASED_INDEX);
                if (parentNode != null)
                {
                    string parentNodeId = ((IPACTwareDescriptor)parentNode).id;
                    if (parentNodeIdToCheck == parentNodeId)
                    {
                        isParentNodeIdOfCurrentConnectingNode = true;
                    }
                    else
                    {
                        isParentNodeIdOfCurrentConnectingNode = IsNodeIdParentNodeOf(parentNode, parentNodeIdToCheck);
                    }
                }
            }

            return isParentNodeIdOfCurrentConnectingNode;
        }

        /// <summary>
        /// Continues the disconnect chain. When the pending node reports, the next entry of
        /// mNodesToDisconnect goes to the overload that takes a node. When no further disconnect is
        /// started, Finish runs again, which raises the events only if no earlier pass did. The
        /// success flag is not consulted, so a failed disconnect continues the chain the same way.
        /// </summary>
        void IPACTwareProjectEvents3.OnDisconnectNode(string id, bool success)
        {
            IPACTwareProjectNode currentDisconnectingNode = null;
            if (mCurrentDisconnectingNode != null)
            {
                try
                {
                    bool isCurrentDisconnectingNode = ((IPACTwareDescriptor)mCurrentDisconnectingNode).id.Equals(id);

                    if (isCurrentDisconnectingNode)
                    {
                        currentDisconnectingNode = mCurrentDisconnectingNode;
                        mCurrentDisconnectingNode = null;

                        bool isNextDisconnectStarted = false;
                        if (mNodesToDisconnect.Count > 0)
                        {
                            isNextDisconnectStarted = Disconnect(mNodesToDisconnect[0] as IPACTwareProjectNode);
                        }

                        if (!isNextDisconnectStarted)
                        {
                            FinishDiagnosisScan(false);
                        }
                    }
                }
                catch (Exception e)
                {
                    string message = string.Format("Error occurred while trying to disconnect DTM '{0}'!", (currentDisconnectingNode != null) ? currentDisconnectingNode.Caption : "n/a");
                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, message + Environment.NewLine + e.ToString());
                }
            }
        }

        void IPACTwareProjectEvents3.OnDownloadNode(string id, bool success)
        {
        }

        void IPACTwareProjectEvents3.OnMoveProjectNode(string id, string newparentid, string oldparentid, bool success)
        {
        }

        void IPACTwareProjectEvents3.OnProjectNameChanged(string name)
        {
        }

        /// <summary>
        /// Unloads and drops the cached component of a removed node, matched by id. The entry is
        /// removed after the loop because a Hashtable cannot be changed while its keys are
        /// enumerated. If anything fails, the whole cache is cleared, so later runs fetch new
        /// components.
        /// </summary>
        void IPACTwareProjectEvents3.OnRemoveProjectNode(string refid, string removedProjectNodeId, bool success)
        {
            try
            {
                IPACTwareDescriptor projectNodeToRemove = null;
                foreach (IPACTwareDescriptor projectNode in mLoadedScanComponents.Keys)
                {
                    if (projectNode.id == removedProjectNodeId)
                    {
                        IPACTwareDiagnosisKernel scanComponent = (IPACTwareDiagnosisKernel)mLoadedScanComponents[projectNode];
                        scanComponent.Unload();
                        projectNodeToRemove = projectNode;
                        break;
                    }
                }
                if (projectNodeToRemove != null)
                {
                    mLoadedScanComponents.Remove(projectNodeToRemove);
                }
            }
            catch (Exception e)
            {
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, e.ToString());
                if (mLoadedScanComponents != null)
                {
                    mLoadedScanComponents.Clear();
                }
            }
        }

        void IPACTwareProjectEvents3.OnSaveProjectNode(string id, bool success)
        {
        }

        void IPACTwareProjectEvents3.OnUploadNode(string id, bool success)
        {
        }

        bool IPACTwareProjectEvents3.RemoveProjectNodeValid(string refid, string id)
        {
            return CheckIsTopologyChangeAllowed();
        }

        /// <summary>
        /// Shows an information box with the localized text when the change is refused, and returns
        /// the answer to the host.
        /// </summary>
        private bool CheckIsTopologyChangeAllowed()
        {
            bool isTopologyChangeAllowed = IsTopologyChangeAllowed();
            if (!isTopologyChangeAllowed)
            {
                string formName = "PWDiagnosisScanManager";
                string resource = "TopologyChangesNotPossible";
                string defaultString = "Changing the topology is not possible while reading device state from devices is in progress. Please wait until the reading of device states is completely finished or stop the reading of device states manually.";
                string message = mMainLanguage.GetString(formName, resource, defaultString);
                string title = mMainLanguage.GetString(formName, "MessageBoxTitlePactware", "PACTware");
                mPWPO.ShowMessageBox(this, message, title, PACTwareEnumMessageTypes.ID_MSG_OKONLY | PACTwareEnumMessageTypes.ID_MSG_INFORMATION);
            }
            return isTopologyChangeAllowed;
        }

        /// <summary>
        /// Same as the topology check, with a text specific to disconnecting;
        /// IsTopologyChangeAllowed decides both.
        /// </summary>
        private bool CheckIsDisconnectAllowed()
        {
            bool isDisconnectAllowed = IsTopologyChangeAllowed();
            if (!isDisconnectAllowed)
            {
                string formName = "PWDiagnosisScanManager";
                string resource = "DisconnectNotPossible";
                string defaultString = "Disconnect not possible while reading device state from devices is in progress. Please stop the reading of device states manually or wait until the reading of device states is completely finished.";
                string message = mMainLanguage.GetString(formName, resource, defaultString);
                string title = mMainLanguage.GetString(formName, "MessageBoxTitlePactware", "PACTware");
                mPWPO.ShowMessageBox(this, message, title, PACTwareEnumMessageTypes.ID_MSG_OKONLY | PACTwareEnumMessageTypes.ID_MSG_INFORMATION);
            }
            return isDisconnectAllowed;
        }

        /// <summary>
        /// Asks the kernel object, cast to IPACTwareDiagnosis, whether a diagnosis is active,
        /// instead of reading this instance's own mIsActive.
        /// </summary>
        private bool IsTopologyChangeAllowed()
        {
            //stop canceling or closing pactware; should continue deep in the call stack though
            if (mIsPactwareShutDownActive)
            {
                return true;
            }

            return !((IPACTwareDiagnosis)mPWBO).IsActive;
        }

        #endregion

        #region "IPACTwareActionEvents implementation"

        void IPACTwareActionEvents.OnOpenProject(bool success)
        {
            mIsPactwareShutDownActive = false;
        }

        /// <summary>
        /// A new project drops what belonged to the old one: the response timer and all cached
        /// components go, and CancelDiagnosisUpdate ends any running scan as cancelled. Clearing
        /// the shutdown flag brings the vetoes back.
        /// </summary>
        void IPACTwareActionEvents.OnNewProject(bool success)
        {
            mIsPactwareShutDownActive = false;
            ResetResponseWaitTimer();
            UnloadAllScanComponents();
            ((IPACTwareDiagnosis)this).CancelDiagnosisUpdate();
        }

        void IPACTwareActionEvents.OnSaveProject()
        {
        }

        /// <summary>
        /// Device catalogue scans are never refused.
        /// </summary>
        bool IPACTwareActionEvents.ScanDeviceCatalogueValid()
        {
            return true;
        }

        void IPACTwareActionEvents.OnScanDeviceCatalgue(bool success)
        {
        }

        void IPACTwareActionEvents.OnChangeState(string id, bool state)
        {
        }

        public void OnSaveProject2(bool success)
        {
        }

        public void BeforeOpenProject()
        {
        }

        /// <summary>
        /// From here until OnNewProject or OnOpenProject, every topology change and disconnect is
        /// allowed.
        /// </summary>
        public void BeforeNewProject()
        {
            mIsPactwareShutDownActive = true;
        }

        public void BeforeSaveProject()
        {
        }

        public void BeforeScanDeviceCatalogue()
        {
        }

        #endregion

        #region "Exception handling"

        private void ShowAndLogUnknownError(Exception ex)
        {
            ShowAndLogUnknownError(ex, string.Empty);
        }

        /// <summary>
        /// Logs the generic unknown-error text, the details and the full exception as an error
        /// entry, then shows a critical message box for MSG_UNKNOWN_ERROR without the details.
        /// </summary>
        private void ShowAndLogUnknownError(Exception ex, string details)
        {
            GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR,
                                       modMessage.GetMessage(mMainLanguage, modMessage.MSG_UNKNOWN_ERROR) + Environment.NewLine + details + Environment.NewLine + ex.ToString());
            modMessage.ShowMessage(mMainLanguage, mPWPO, modMessage.MSG_UNKNOWN_ERROR, PACTwareEnumMessageTypes.ID_MSG_OKONLY | PACTwareEnumMessageTypes.ID_MSG_CRITICAL, "");
        }

        #endregion

        //Occurs if PACTware starts an update for the diagnosis state of a node
        public event BeforeStartDiagnosisUpdateEventHandler BeforeStartDiagnosisUpdate;
    }
}
