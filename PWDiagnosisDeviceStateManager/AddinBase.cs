/*
 * Connects a Device State Manager window to PACTware as an add-in, and keeps that window's node
 * tree and grids in step with the project. Initialise stores the kernel interfaces, loads the
 * language and registers this object for project and action events. GetMenu offers the window in
 * the project and view menus, each entry tagged with a typinfo string. PACTware passes that string
 * back to GetUserInterfaceProgId, which names the form class, and to StartApplication, which
 * closes the window. Project, node and transaction events call RebuildNodesAndGrids. The
 * transaction counter and the open and shutdown flags defer or skip that work while the project is
 * being replaced or a batch of changes is still running.
 */
using System;
using System.Linq;
using System.Text;
// needed for PACTware Addin support
using PWID;
using PWUtil4;
using PWCommon;
using PWDiagnosisDeviceStateManager.BusinessObjects;
using PWDiagnosisDeviceStateManager;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace PWDiagnosisDeviceStateManager
{
    /// <summary>
    /// PACTware reaches one instance through all these interfaces. The window id, root node, flags
    /// and transaction count are therefore shared by the menu callbacks and every event handler.
    /// </summary>
    public class AddinBase : IPACTwareDescriptor, IPACTwareInfomation, IPACTwareAddinKernel, IPACTwareControlInformation,
                             IPACTwareProjectEvents, IPACTwareActionEvents2, IPACTwareActionEvents, IPACTwareTransactionEvents, IPACTwareProjectNodeEvents
    {
        #region Constants

        /// <summary>
        /// Typinfo strings that tie menu entries to actions. GetMenu attaches them to menu items,
        /// GetUserInterfaceProgId maps both load strings to the main form, and StartApplication
        /// acts only on the unload string.
        /// </summary>
        private const string CUIPWDIAGNOSTICSCANPLUGINLOAD = "###PWDIAGNOSTICSCANPLUGINLOAD###";
        public const string CUIPWDIAGNOSTICSCANPLUGINLOAD_VIA_VIEW_MENU = "###PWDIAGNOSTICSCANPLUGINLOADVIAVIEMENU###";
        private const string CUIPWDIAGNOSTICSCANPLUGINUNLOAD = "###PWDIAGNOSTICSCANPLUGINUNLOAD###";

        #endregion

        #region Attributes

        /// <summary>
        /// Disposed and cleared in Unload, and exposed read-only through the Manager property.
        /// </summary>
        private BusinessObjects.Manager mManager = null;

        private IPACTwareProject mPWProject = null;
        private GUI.MainForm mMainForm;
        private clsLanguage mMainLanguage;
        private IPACTwareUIKernel mPWUIKernel;
        private IPACTwareKernel mPWKernel;
        private IPACTwareErrorHandler mPWErrorHandler;
        private IPACTwareProjectNode mRootNode;
        /// <summary>
        /// An empty string means the window is not open. Both menus and RebuildNodesAndGrids test
        /// it before looking the window up.
        /// </summary>
        private string mDeviceStateManagerWndId = "";
        private IPACTwareWindowCollection mPWPOWindowCol = null;
        /// <summary>
        /// Set in BeforeNewProject and cleared in OnNewProject and OnOpenProject. While it is set,
        /// topology checks always allow changes, and node removal and transaction end skip the
        /// rebuild.
        /// </summary>
        private bool mIsPactwareShutDownActive;
        private object mLockObj = new object();

        /// <summary>
        /// True from BeforeOpenProject until OnOpenProject. While it is true, node add and remove
        /// events do not rebuild, because OnOpenProject does one full rebuild afterwards.
        /// </summary>
        private bool mIsOpenProjectInProgress = false;
        /// <summary>
        /// Depth of nested PACTware transactions counted while the window is open. Node events are
        /// ignored while it is above zero, and the last OnTransactionEnd does a single rebuild
        /// instead.
        /// </summary>
        private int mTransactionCount = 0;

        /// <summary>
        /// Changed by the Language setter, so the menu text returned through Name follows the
        /// active PACTware language.
        /// </summary>
        private string m_AddinName = "Device State Manager";
        #endregion


        #region Constructor

        public AddinBase()
        {
            // Starts true for each new add-in instance; nothing in this class changes it.
            IsShownForTheFirstTime = true;
        }

        #endregion

        #region properties

        /// <summary>
        /// Write-only. Each assignment asks PACTware to rebuild the view menu, so that GetMenu runs
        /// again and the entry switches between its open and closed forms.
        /// </summary>
        internal string DeviceStateManagerWndId
        {
            set
            {
                mDeviceStateManagerWndId = value;
                // The menu refresh is only sent when the UI kernel also implements the add-in
                // kernel events interface; otherwise the new id is just stored.
                if (PwuiKernel is IPACTwareAddinKernelEvents)
                {
                    (PwuiKernel as IPACTwareAddinKernelEvents).OnMenuChanged(this, PACTwareEnumMenuTyp.ID_MENU_VIEW);
                }
            }
        }

        public clsLanguage MainLanguage
        {
            get
            {
                return mMainLanguage;
            }
            set
            {
                mMainLanguage = value;
            }
        }

        internal IPACTwareKernel PWBO
        {
            get
            {
                return mPWKernel;
            }
        }

        public BusinessObjects.Manager Manager
        {
            get
            {
                return mManager;
            }
        }

        #endregion

        #region IPACTwareDescriptor Members

        public string version
        {
            get { return "4.1.0.41"; }
        }

        public PACTwareEnumObjectTyp typ
        {
            get { return PACTwareEnumObjectTyp.ID_PWADDIN; }
        }

        public string id
        {
            get { return "{90466FF6-06FC-4594-A9F2-7031560E49A3}"; }
        }

        #endregion

        #region IPACTwareInformation Members

        public Icon CompanyIcon
        {
            get { return null; }
        }

        public string Description
        {
            get { return "PACTware Device State Manager"; }
        }

        public string Name
        {
            get { return m_AddinName; }
        }

        public Icon Icon
        {
            get { return null; }
        }

        public string Company
        {
            get { return "ixmetia gmbh"; }
        }

        #endregion

        #region IPACTwareAddinKernel Members

        /// <summary>
        /// Initialize the DTM Addin
        /// PACTware calls Initialise(ByVal kernel As IPACTwareUIKernel) when the Addin is loaded.
        /// @Start
        /// Addin can use "Kernel.PACTwareKernel" to get access on the Kernel interface of PACTarge API or so can send messages to PACTware
        /// @END
        /// </summary>
        /// <param name="kernel">IPACTwareUIKernel</param>
        /// <returns>Return "true" value after a successful initialization</returns>
        public bool Initialise(IPACTwareUIKernel kernel)
        {
            // The steps run in order because each uses the one before: the project comes from the
            // kernel, and the kernel comes from the UI kernel.
            mPWUIKernel = kernel;
            mPWKernel = kernel.PACTwareKernel();
            mPWProject = mPWKernel.Project();
            // This is a direct cast, so it throws if the UI kernel object does not also implement
            // the window collection. The error handler lookup uses "as" and yields null instead.
            mPWPOWindowCol = (IPACTwareWindowCollection)kernel;
            mPWErrorHandler = (mPWKernel as IPACTwareErrorHandler);

            clsPACTware pactware = new clsPACTware();
            // The language object must exist before the Language property is assigned below,
            // because the setter calls SetLanguageLcid and GetString on it.
            mMainLanguage = new clsLanguage(pactware, "PWDIAGNOSTICSCANADDINLNG", "PWHLPENG.CHM", "ENG", "English", 1033);

            //read the relevant language of active PACTware
            Language = kernel.Language;

            // init main addin singleton object
            modDebug.Initialize( this.mPWKernel);

            //set some global variables
            GlobalVariables.MainLanguage = this.mMainLanguage;
            // The error handler and logger are published as globals so that classes without a
            // reference to this add-in can report errors. The logger is null if the kernel lacks
            // IPACTwareLog3.
            GlobalVariables.PWErrorHandler = this.mPWErrorHandler;
            GlobalVariables.PWLogger = (mPWKernel as IPACTwareLog3);

            // hook into project events of PACTware
            mPWProject.AddEventSink(this);

            // hook into global action events of PACTware
            (mPWKernel as IPACTwareAction).AddEventSink(this);
            
            // Event sinks are registered only once all globals are set, so a callback arriving
            // straight away finds them ready.
            return true;
        }

        /// <summary>
        /// Returns the type of Addin that the PACTware uses for calling Addin menu or other
        /// Ptions to wave in the right position
        /// </summary>
        public PACTwareEnumAddinTyp Typ
        {
            // Always reports the general add-in type, whatever project is loaded.
            get { return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL; }
        }

        /// <summary>
        /// Addin will be closed
        /// In case of unload, the Addin must be check the references
        /// PACTware calls Unload() when Addin is unloaded.
        /// </summary>
        public bool Unload()
        {
            // The form and manager are disposed and nulled before the event sinks are removed. The
            // project sink is only removed when Initialise got as far as obtaining a project.
            if (mMainForm != null)
            {
                mMainForm.Dispose();
                mMainForm = null;
            }
            if (mManager != null)
            {
                mManager.Dispose();
                mManager = null;
            }
            (mPWKernel as IPACTwareAction)?.RemoveEventSink(this);

            if (mPWProject != null)
            {
                mPWProject.RemoveEventSink(this);
            }

            return true;
        }
        /// <summary>
        /// StartApplication is called when the user click on the menu entry for starting the application
        /// PACTware calls StartApplication(Typ, Typeinfo) when Addin is activated.
        /// </summary>
        /// <param name="typ"></param>
        /// <param name="typinfo"></param>
        /// <returns></returns>
        public string StartApplication(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            // Every path that completes returns an empty string, and the error path returns null.
            // The load strings do nothing here, because the form class for them is named by
            // GetUserInterfaceProgId.
            string returnvalue = "";
            IPACTwareWindow window;

            try
            {
                if ( typ == PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD)
                {
                    switch ( typinfo)
                    {
                        case CUIPWDIAGNOSTICSCANPLUGINUNLOAD:
                        // An empty id means there is no open window to close.
                        if ( mDeviceStateManagerWndId != "" )
                        {
                            try
                            {
                                // Item can throw for an id the collection does not know. That case
                                // is treated as no window, so the request just does nothing.
                                window = mPWPOWindowCol.Item( mDeviceStateManagerWndId);
                            }
                            catch
                            {
                                window = null;
                            }
                            if ( window != null )
                            {
                                window.Unload();
                            }
                        }
                        break;
                    }
                }

                return returnvalue;
            }
            catch (Exception ex)
            {
                string errMessage = string.Format("Error occured in StartApplication of '{0}':", this.GetType().FullName);
                // The error goes to PACTware's error handler with the full type name and exception
                // text. A running diagnosis update is then cancelled so that it does not keep
                // going after the failure.
                GlobalVariables.PWErrorHandler.Add(this, errMessage + Environment.NewLine + ex.ToString());
                if (this.PWBO != null)
                {
                    (PWBO as IPACTwareDiagnosis).CancelDiagnosisUpdate();
                }
            }
            // Only reached after an exception has been caught, which lets PACTware tell a failure
            // apart from the normal empty result.
            return null;
        }

        /// <summary>
        /// Addin will be selected in context menu
        /// Adding a menu in the correct position
        /// Call Menu depends on the Parameter typ and node
        /// PACTware calls GetMenu(AType, ANode) when PACTware need a menu of spezific typ.
        /// </summary>
        /// <param name="typ">Enum Typ = Value of menu that you need</param>
        /// <param name="node">Project node of action or null.</param>
        /// <returns>Interface of IPACTwareMenu</returns>
        public IPACTwareMenu GetMenu(PACTwareEnumMenuTyp typ, IPACTwareProjectNode node)
        {
            IPACTwareMenu menu = null;

            // Project menu
            if (typ == PACTwareEnumMenuTyp.ID_MENU_PROJECT)
            {
                // A project menu entry is only offered when the project holds at least one node;
                // otherwise menu stays null.
                if ( mPWProject.Collection.Count > 0 )
                {
                    if ( node != null)
                    {
                        // For a clicked node, no entry is offered when the node's catalogue lists
                        // no supported protocols or the node is not a diagnosis node.
                        if ( node.CatalogueObject.SupportedProtocols == null || 
                             node.CatalogueObject.SupportedProtocols.Count == 0 ||
                             !( node is IPACTwareProjectNodeDiagnosis))
                        {
                            return null;
                        }
                    }
                    
                    clsMenu    Menu = new clsMenu();
                    clsMenuItem MenuItem;
                    bool HasDeviceState = false;

                    // A null node means the menu is for the whole project, which is always treated
                    // as having device states.
                    if (node == null)
                    {
                        HasDeviceState = true;
                    }

                    else if ((node != null) && (node.Childs != null))
                    {
                        // The child collection is 1-based, hence Item(i + 1). The loop stops at
                        // the first child that qualifies.
                        for (int i = 0; i < node.Childs.Count; i++)
                        {
                            IPACTwareProjectNode child = node.Childs.Item(i + 1);
                            // The entry is enabled only if a child is a device, or a channel that
                            // has children of its own, so that there are device states to read.
                            if (child.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                            {
                                HasDeviceState = true;
                                break;
                            }
                            else if (child.Typ == PACTwareEnumProjectNodeTyp.ID_CHANNEL)
                            {
                                if (child.Childs != null && child.Childs.Count > 0)
                                {
                                    HasDeviceState = true;
                                    break;
                                }
                            }
                        }
                    }
                    
                    bool isDeviceStateManagerOpen = !string.IsNullOrEmpty(mDeviceStateManagerWndId);
                    // The entry is disabled while the window is open. For example, a node with a
                    // device child gives true, but with the window open the value becomes false.
                    HasDeviceState = HasDeviceState && !isDeviceStateManagerOpen;

                    // The open state and the computed flag are passed to the item, and the plain
                    // load string is used as typinfo.
                    MenuItem = new clsMenuItem(this.Name, isDeviceStateManagerOpen, HasDeviceState, null, null,
                                                PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD,
                                                CUIPWDIAGNOSTICSCANPLUGINLOAD);
                    Menu.Add(MenuItem);
                    // The root node is taken from the menu context only while the window is
                    // closed. Opening from a channel's menu makes that channel the root, while the
                    // project-level menu stores null. An open window keeps its current root.
                    if ( !isDeviceStateManagerOpen )
                    {
                        mRootNode = node;                        
                    }

                    menu = Menu;
                }
            }

            // view menu main entry
            if (typ == PACTwareEnumMenuTyp.ID_MENU_VIEW)
            {
                clsMenu    Menu = new clsMenu();
                clsMenuItem MenuItem;
                // The view entry is always enabled. Its typinfo toggles: with the window open it
                // carries the unload string, so choosing it closes the window, and otherwise it
                // opens the window through the view-menu load string.
                MenuItem = new clsMenuItem(this.Name, mDeviceStateManagerWndId != "", true, null, null,
                                            PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD,
                                            (mDeviceStateManagerWndId != "" ? CUIPWDIAGNOSTICSCANPLUGINUNLOAD : CUIPWDIAGNOSTICSCANPLUGINLOAD_VIA_VIEW_MENU));

                Menu.Add(MenuItem);
                menu = Menu;
                
            }
            return menu;
        }

        /// <summary>
        /// PACTware calls TerminateApplication when the application will be closed.
        /// using a string with a refrence to the sender for multiple user interfaces
        /// in the future
        /// </summary>
        /// <param name="refid"></param>
        /// <returns></returns>
        public bool TerminateApplication(string refid)
        {
            // Always agrees to termination and does no cleanup here; that is done in Unload.
            return true;
        }

        /// <summary>
        /// PACTware calls Language when need an individual language of this Addin. Returns Code of language
        /// </summary>
        public Int32 Language
        {
            get
            {
                 return this.mMainLanguage.SelectedLCID;
            }
            set
            {
                // The class name serves as both section and key, with the English name as
                // fallback. The language is switched first so that the lookup uses the new
                // language.
                string formName = this.GetType().Name;
                mMainLanguage.SetLanguageLcid(value, true);
                m_AddinName = mMainLanguage.GetString(formName, formName, "Device State Manager");
            }
        }


            

        /// <summary>
        /// Stores and returns the root node at project structure
        /// </summary>
        public IPACTwareProjectNode RootNode
        {
            get
            {
                return mRootNode;
            }
            set
            {
                // Also set from GetMenu, cleared when a project is opened or created, and nulled
                // by UpdateRootNode once its node has left the project.
                mRootNode = value;
            }
        }

        /// <summary>
        /// Stores and returns a reference to the PACTware user interface object'
        /// </summary>
        public IPACTwareUIKernel PwuiKernel
        {
            get
            {
                return this.mPWUIKernel;
            }
        }
        

        #endregion

        #region IPACTwareControlInformation Members

        public string GetUserInterfaceProgId(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            // Both load strings resolve to the main form, and the about page has its own control.
            // Any other combination, including the unload string, gives an empty string.
            switch (typ)
            {
                case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD:
                    switch (typinfo)
                    {
                        case CUIPWDIAGNOSTICSCANPLUGINLOAD_VIA_VIEW_MENU:
                        case CUIPWDIAGNOSTICSCANPLUGINLOAD:
                            return "PWDiagnosisDeviceStateManager.GUI.MainForm";
                    }
                    break;
                case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT:
                    return "PWDiagnosisDeviceStateManager.GUI.ctrlAbout";
            }

            return "";
        }

        /// <summary>
        /// Set true only by a successful OnOpenProject and false by OnNewProject.
        /// </summary>
        public bool IsProjectLoaded
        {
            get;
            set;
        }

        public bool IsShownForTheFirstTime
        {
            get;
            set;
        }

        #endregion

        #region PACTware Events

        bool IPACTwareProjectEvents.AddProjectNodeValid(string refid, string parentid, string catalogueid)
        {
            // Returning false refuses the add, after the user has seen a message explaining why.
            return this.CheckIsTopologyChangeAllowed();
        }

        void IPACTwareProjectEvents.OnAddProjectNode(string refid, string id)
        {
            modDebug.TraceIn();
            // Work is skipped inside a transaction and while a project is opening; the transaction
            // end or OnOpenProject rebuilds later. Shutdown is not checked here, unlike in
            // OnRemoveProjectNode.
            if (mTransactionCount <= 0 && !mIsOpenProjectInProgress)
            {
                IPACTwareProjectNode node = mPWKernel.Project().GetProjectNode(id);
                if (node != null)
                {
                    // The add-in registers itself for the new node's events, and the rebuild
                    // passes the new id so the form can do a targeted rebuild.
                    node.AddEventSink(this);
                }
                this.RebuildNodesAndGrids(false, id);
            }
            modDebug.TraceOut();
        }

        bool IPACTwareProjectEvents.RemoveProjectNodeValid(string refid, string id)
        {
            return CheckIsTopologyChangeAllowed();
        }

        void IPACTwareProjectEvents.OnRemoveProjectNode(string refid, string id)
        {
            modDebug.TraceIn();
            // Same deferral as for adding, and it is also skipped during shutdown.
            if (mTransactionCount <= 0 && !mIsPactwareShutDownActive && !mIsOpenProjectInProgress)
            {
                // If the node can no longer be resolved, there is nothing to unregister, but the
                // full rebuild still runs.
                IPACTwareProjectNode node = mPWKernel.Project().GetProjectNode(id);
                if (node != null)
                {
                    node.RemoveEventSink(this);
                }
                this.RebuildNodesAndGrids(false, string.Empty);
            }
            modDebug.TraceOut();
        }

        void IPACTwareProjectEvents.OnConnectNode(string id)
        {
        }

        void IPACTwareProjectEvents.OnDisconnectNode(string id)
        {
        }

        bool IPACTwareProjectEvents.DisconnectNodeValid(string id)
        {
            // Disconnect uses the same rule as topology changes but shows its own message.
            return CheckIsDisconnectAllowed();
        }

        void IPACTwareProjectEvents.OnDownloadNode(string id, bool success)
        {
        }

        void IPACTwareProjectEvents.OnUploadNode(string id, bool success)
        {
        }

        void IPACTwareProjectEvents.OnProjectNameChanged(string name)
        {
        }

        void IPACTwareProjectEvents.OnChanged(bool changed)
        {
        }

        void IPACTwareProjectEvents.OnSaveProjectNode(string id, bool success)
        {
        }

        void IPACTwareProjectEvents.OnMoveProjectNode(string id, string newparentid, string oldparentid)
        {
        }

        private bool CheckIsTopologyChangeAllowed()
        {
            // Both check methods share IsTopologyChangeAllowed and differ only in the text of the
            // message.
            bool isAllowed = this.IsTopologyChangeAllowed();
            if (!isAllowed)
            {
                string sectionName = "MainForm";
                string keyName = "TopologyChangesNotPossible";
                string defaulttext = "Changing the topology is not possible while reading device state from devices is in progress. Please wait until the reading of device states is completely finished or stop the reading of device states manually.";
                // Text is read from the MainForm section of the language file, and the English
                // default is used when the key is missing.
                string message = mMainLanguage.GetString(sectionName, keyName, defaulttext);
                string caption = mMainLanguage.GetString(sectionName, "MessageBoxTitlePactware", "PACTware");
                // A critical message box is shown before returning, so the user learns why the
                // action was refused.
                mPWUIKernel.ShowMessageBox(this, message, caption, PACTwareEnumMessageTypes.ID_MSG_CRITICAL);
            }
            return isAllowed;
        }

        private bool CheckIsDisconnectAllowed()
        {
            bool isAllowed = this.IsTopologyChangeAllowed();
            if (!isAllowed)
            {
                string sectionName = "MainForm";
                string keyName = "DisconnectNotPossible";
                string defaulttext = "Disconnect not possible while reading device state from devices is in progress. Please stop the reading of device states manually or wait until the reading of device states is completely finished.";
                string message = mMainLanguage.GetString(sectionName, keyName, defaulttext);
                string caption = mMainLanguage.GetString(sectionName, "MessageBoxTitlePactware", "PACTware");
                mPWUIKernel.ShowMessageBox(this, message, caption, PACTwareEnumMessageTypes.ID_MSG_CRITICAL);
            }
            return isAllowed;
        }

        private bool IsTopologyChangeAllowed()
        {
            // allow topology change during shutdown of pactware to prevent pactware lock
            if (this.mIsPactwareShutDownActive)
            {
                return true;
            }

            // Changes are refused while PACTware reports an active diagnosis, which is the reading
            // of device states.
            return !(this.PWBO as IPACTwareDiagnosis).IsActive;
        }

        private void RebuildNodesAndGrids(bool isNewProjectOrOpenProject, string idOfAddedProjectNode)
        {
            modDebug.TraceIn();
            
            PWDiagnosisDeviceStateManager.GUI.MainForm deviceStateManager = null;
            // Lookup errors leave the form null, so the rebuild is skipped when no window is
            // found.
            try
            {
                deviceStateManager = this.GetDeviceStateManagerControl();
            }
            catch (Exception)
            {
                // don't care, this is normal behaviour in error scenario.
            }

            if (deviceStateManager != null)
            {
                // The root node is checked before rebuilding, so the form never rebuilds from a
                // node that has just been removed.
                this.UpdateRootNode();
                if (isNewProjectOrOpenProject)
                {
                    deviceStateManager.Reset();
                }

                // An empty id asks for a full rebuild, and a node id asks for a rebuild around
                // that node.
                if (string.IsNullOrEmpty(idOfAddedProjectNode))
                {
                    deviceStateManager.RebuildNodesAndGrids();
                }
                else
                {
                   deviceStateManager.RebuildNodesAndGrids(idOfAddedProjectNode);
                }
            }
            modDebug.TraceOut();
        }

        private void UpdateRootNode()
        {
            // The root is dropped when its id no longer resolves in the current project.
            if (this.mRootNode != null && this.mPWKernel.Project().GetProjectNode(((IPACTwareDescriptor)this.mRootNode).id) == null)
            {
                this.mRootNode = null;
            }
        }

        private PWDiagnosisDeviceStateManager.GUI.MainForm GetDeviceStateManagerControl()
        {
            PWDiagnosisDeviceStateManager.GUI.MainForm deviceStateManager = null;
            // Item may throw for an unknown id. Callers other than RebuildNodesAndGrids do not
            // catch that.
            IPACTwareWindow window = mPWPOWindowCol.Item(this.mDeviceStateManagerWndId);
            if (window != null)
            {
                Control windowControl = window as Control;
                if (windowControl != null)
                {
                    // Only the window's direct child controls are searched, and the first MainForm
                    // found is returned.
                    foreach (Control control in windowControl.Controls)
                    {
                        if (control is GUI.MainForm)
                        {
                            deviceStateManager = control as GUI.MainForm;
                            break;
                        }
                    }
                }
            }
            return deviceStateManager;
        }

        public void OnOpenProject(bool success)
        {
            modDebug.TraceIn();
            // Both flags and the root node are reset first, so that events after opening are
            // handled normally again.
            this.mIsPactwareShutDownActive = false;
            this.mIsOpenProjectInProgress = false;
            mRootNode = null;

            if (success)
            {
                IsProjectLoaded = true;
                // The form is reset only when opening succeeded. The rebuild below passes true, so
                // it resets the form once more before rebuilding.
                this.ResetDeviceStateManagerGui();
            }
            if (mTransactionCount <= 0)
            {
                // Skipped while a transaction is open; the rebuild then waits for
                // OnTransactionEnd.
                this.RebuildNodesAndGrids(true, string.Empty);
            }
            modDebug.TraceOut();
        }

        public void OnNewProject(bool success)
        {
            modDebug.TraceIn();
            this.mIsPactwareShutDownActive = false;
            mRootNode = null;
            // A new project marks no project as loaded, even if creating it succeeded.
            IsProjectLoaded = false;
            if (success)
            {
                this.ResetDeviceStateManagerGui();
            }
            if (mTransactionCount <= 0)
            {
                this.RebuildNodesAndGrids(true, string.Empty);
            }
            modDebug.TraceOut();
        }


        private void ResetDeviceStateManagerGui()
        {
            // Exceptions from the window lookup are not caught here.
            GUI.MainForm deviceStateManager = this.GetDeviceStateManagerControl();
            if (deviceStateManager != null)
            {
                deviceStateManager.Reset();
            }
        }

        public void OnSaveProject()
        {
        }

        public bool ScanDeviceCatalogueValid()
        {
            return true;
        }

        public void OnScanDeviceCatalgue(bool success)
        {
        }
        #endregion

        #region IPACTwareActionEvents Members

        public void OnChangeState(string id, bool state)
        {
        }

        public void OnSaveProject2(bool success)
        {
        }

        public void BeforeOpenProject()
        {
            // Raised before the project is replaced. Node add and remove events are ignored from
            // here until OnOpenProject runs.
            this.mIsOpenProjectInProgress = true;
        }

        public void BeforeNewProject()
        {
            // Setting the shutdown flag allows topology changes and suppresses removal rebuilds
            // while the old project is torn down. OnNewProject or OnOpenProject clears it.
            this.mIsPactwareShutDownActive = true;
        }

        public void BeforeSaveProject()
        {
        }


        public void BeforeScanDeviceCatalogue()
        {
        }

        #endregion

        #region IPACTwareTransactionEvents Members

        void IPACTwareTransactionEvents.OnTransactionStart(string invokeid)
        {
            // A transaction is only counted when the window is present, so with the window closed,
            // starts and ends leave the count at zero.
            if (this.GetDeviceStateManagerControl() != null)
            {
                this.mTransactionCount++;
            }
        }

        void IPACTwareTransactionEvents.OnTransactionEnd(string invokeid, bool success)
        {
            // Counts down whenever the count is above zero. An end whose start
            // was not counted is ignored, so the count cannot fall below zero.
            if (this.mTransactionCount > 0)
            {
                this.mTransactionCount--;
                // Only the end of the outermost transaction rebuilds. For example, two starts give
                // 2; the first end leaves 1 and does nothing, the second reaches 0 and rebuilds
                // once, unless a new project is being created or a project is opening.
                if (this.mTransactionCount <= 0 && !this.mIsPactwareShutDownActive && !this.mIsOpenProjectInProgress)
                {
                    this.mTransactionCount = 0;
                    this.RebuildNodesAndGrids(false, string.Empty);
                }
            }
        }

        #endregion

        #region IPACTwareProjectNodeEvents Members

        void IPACTwareProjectNodeEvents.OnCaption(IPACTwareDescriptor descriptor, string caption)
        {
        }

        void IPACTwareProjectNodeEvents.OnIcon(IPACTwareDescriptor descriptor, Icon icon)
        {
        }

        void IPACTwareProjectNodeEvents.OnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state)
        {
        }

        void IPACTwareProjectNodeEvents.OnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state)
        {
        }

        void IPACTwareProjectNodeEvents.OnVisible(IPACTwareDescriptor descriptor, bool visible)
        {
        }
        #endregion
    }
}
