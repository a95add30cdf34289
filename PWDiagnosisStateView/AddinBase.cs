/*
 * Plugs a diagnosis state view into the host application as an add-in. Initialise wires up the
 * host kernel, creates the Manager over the kernel's diagnosis data and the language object, and
 * publishes the language and error handler through GlobalVariables. It must run before Language,
 * GetMenu or Unload touch mMainLanguage or the window collection. The View menu offers one item
 * whose command tag is the load marker while no window id is stored and the unload marker once one
 * is. GetUserInterfaceProgId resolves the load marker to the view control, and StartApplication
 * handles the unload marker by closing that window. Whether the view was open is written to the
 * user registry in Unload and read back in OnInitialisedFinished to reopen it.
 */
using System;
using System.Text;
using System.Drawing;
using System.Windows.Forms;


using PWID;

using PWUtil4;



namespace PWDiagnosisStateView
{
    /// <summary>
    /// Registers itself as the UI kernel's event sink in Initialise and removes itself again in
    /// Unload, so the OnXxx handlers below only fire between those two calls.
    /// </summary>
    public class AddinBase : clsPWBase, IPACTwareAddinKernel, IPACTwareControlInformation, IPACTwareUIKernelEvents
    {
        #region --==## C O N S T A N T S ##==--

        /// <summary>
        /// Tag for opening the view: GetMenu hands it out while no window id is stored,
        /// GetUserInterfaceProgId maps it to the view control and OnInitialisedFinished passes it
        /// to ShowWindow.
        /// </summary>
        private const string CUIDiagnosisSTATEVIEWLOAD = "###DiagnosisSTATEVIEWLOAD###";
        /// <summary>
        /// Tag for closing the view: GetMenu hands it out while a window id is stored, and
        /// StartApplication reacts to it by unloading that window.
        /// </summary>
        private const string CUIDiagnosisSTATEVIEWUNLOAD = "###DiagnosisSTATEVIEWUNLOAD###";

        #endregion

        #region --==## D E C L A R A T I O N ##==--

        /// <summary>
        /// Created in Initialise from the host kernel; null before that.
        /// </summary>
        private PWDiagnosisStateView.BusinessObjects.Manager mManager;

        private IPACTwareProject mPWProject;
        private IPACTwareUIKernel mPWPOUIKernel;
        private IPACTwareWindowCollection mPWPOWindowCol;
        private IPACTwareKernel mPWKernel;
        private IPACTwareKernel3 mPWKernel3;
        private IPACTwareErrorHandler mPWErrorHandler;

        /// <summary>
        /// Same object as GlobalVariables.MainLanguage after Initialise; Unload clears this field
        /// but leaves the global set.
        /// </summary>
        private clsLanguage mMainLanguage;

        /// <summary>
        /// Both strings are filled by the Language setter; until then they are empty, and
        /// IPACTwareInfomation_Name falls back to the base name.
        /// </summary>
        private string mNameStr = "";
        private string mMenuDiagnosisStateViewStr = "";

        /// <summary>
        /// Window id of the open view; empty means no view is open. It decides the menu item's
        /// state and tag in GetMenu and whether Unload looks the window up.
        /// </summary>
        private string mDiagnosisStateViewWndId = "";
	
        #endregion


        #region --==## C O N S T R U C T O R ##==--

        public AddinBase()
        {
        }

        #endregion


        #region --==## P R O P E R T I E S ##==--

        public IPACTwareUIKernel PwuiKernel
        {
            get { return mPWPOUIKernel; }
        }

        internal IPACTwareKernel PWBO
        {
            get { return mPWKernel; }
        }

        internal IPACTwareKernel3 PWBO3
        {
            get { return mPWKernel3; }
        }

        internal PWDiagnosisStateView.BusinessObjects.Manager Manager
        {
            get { return mManager; }
        }

        internal clsLanguage MainLanguage
        {
            get { return mMainLanguage; }
            set { mMainLanguage = value; }
        }

        /// <summary>
        /// Write-only: after storing the id it asks the host to rebuild the View menu, so GetMenu
        /// is called again and the item's state and tag follow the new id. This only happens when
        /// the UI kernel also implements IPACTwareAddinKernelEvents.
        /// </summary>
        internal string DiagnosisStateViewWndId
        {
            set
            {
                modDebug.TraceIn();
                mDiagnosisStateViewWndId = value;
                if (this.mPWPOUIKernel is IPACTwareAddinKernelEvents)
                {
                    ((IPACTwareAddinKernelEvents)this.mPWPOUIKernel).OnMenuChanged(this, PACTwareEnumMenuTyp.ID_MENU_VIEW);
                }
                modDebug.TraceOut();
            }
        }
        #endregion

        #region IPACTwareInfomation Members

        #region OVERRIDEN PROPRTIES ...

        public override Icon IPACTwareInfomation_CompanyIcon
        {
            get { return null; }
        }

        public override string IPACTwareInfomation_Description
        {
            get { return "PACTware Diagnosis State View"; }
        }

        /// <summary>
        /// Returns the localized name once the Language setter has run, otherwise the base class
        /// name.
        /// </summary>
        public override string IPACTwareInfomation_Name
        {
            get {
                if (mNameStr != "")
                    return mNameStr;
               return base.IPACTwareInfomation_Name;
            }
        }

        public override Icon IPACTwareInfomation_Icon
        {
            get { return base.IPACTwareInfomation_Icon; }
        }

        public override string IPACTwareInfomation_Company
        {
            get { return "ixmetia gmbh"; }
        }

        public override PACTwareEnumObjectTyp IPACTwareDescriptor_typ
        {
            get { return PACTwareEnumObjectTyp.ID_PWUSERINTERFACE; }
        }

        public override string IPACTwareDescriptor_id
        {
            get { return "{C8AC2041-0BCB-4268-84CE-E226F7734521}"; }
        }

        #endregion

        #endregion

        #region IPACTwareAddinKernel Members

        /// <summary>
        /// The order matters: modDebug is initialised first so the tracing in every later step
        /// works, and mMainLanguage must exist before the Language property is assigned, because
        /// its setter dereferences it. It returns true once every step completes; exceptions from
        /// the casts are not caught.
        /// </summary>
        public bool Initialise(IPACTwareUIKernel kernel)
        {

            bool functionReturnValue = false;
            modDebug.Initialize(kernel.PACTwareKernel());
            modDebug.TraceIn();

            this.mPWPOUIKernel = kernel;
            this.mPWPOUIKernel.AddEventSink(this);
            // The window collection is the UI kernel object itself, reached by a hard cast, so a
            // kernel without IPACTwareWindowCollection throws InvalidCastException here.
            this.mPWPOWindowCol = (IPACTwareWindowCollection)kernel;

            this.mPWKernel = kernel.PACTwareKernel();
            // A hard cast as well, so it throws if the kernel lacks IPACTwareKernel3.
            this.mPWKernel3 = (IPACTwareKernel3)(this.mPWKernel);
            this.mPWProject = this.mPWKernel.Project();

            // The 'as' cast yields null when the kernel has no error handler, and that null is
            // passed on to GlobalVariables.
            this.mPWErrorHandler = this.mPWKernel as IPACTwareErrorHandler;

    
            clsPACTware pACTware = new clsPACTware();

            // The Manager constructor reads the current-state and history data views from this
            // kernel.
            mManager = new PWDiagnosisStateView.BusinessObjects.Manager(mPWKernel);

            // *** LANGUAGE

            mMainLanguage = new clsLanguage(pACTware, "PWDiagnosisSTATEVIEWADDINLNG", "PWHLPENG.CHM", "ENG", "English", 1033);
            // Applies the host's LCID, which also loads the localized add-in name and menu
            // caption.
            this.Language = kernel.Language;
            GlobalVariables.MainLanguage = mMainLanguage;
            GlobalVariables.PWErrorHandler = mPWErrorHandler;
         
          
            functionReturnValue = true;

            modDebug.TraceOut();

            return functionReturnValue;
        }

        public PACTwareEnumAddinTyp Typ
        {
            get
            {
                return PACTwareEnumAddinTyp.ID_ADDIN_GENERAL;
            }
        }

        /// <summary>
        /// Stores whether the view should reopen, detaches from the host and drops the kernel
        /// references. The flag is "1" only when a window id is stored, the lookup succeeds and the
        /// window is not a minimized Form; a minimized window or a failed lookup gives "0". Errors
        /// from RemoveEventSink are swallowed so the cleanup still runs.
        /// </summary>
        public bool Unload()
        {
            bool functionReturnValue = false;
            modDebug.TraceIn();

            if (this.mPWPOUIKernel != null)
            {
                string viewisvisible = "0";
                if (this.mDiagnosisStateViewWndId != "")
                {
                    IPACTwareWindow wnd;
                    try
                    {
                        wnd = this.mPWPOWindowCol.Item(this.mDiagnosisStateViewWndId);
                    }
                    catch
                    {
                        wnd = null;
                    }
                    if (wnd != null)
                    {
                        viewisvisible = "1";
                        if (wnd is Form)
                        {
                            if (((Form)wnd).WindowState == FormWindowState.Minimized)
                            {
                                viewisvisible = "0";
                            }
                        }
                    }
                }
                // This is the value OnInitialisedFinished reads back at the next start to decide
                // whether to show the view.
                clsRegistry.SaveSettingExt(clsRegistry.CREGPATHUSER, clsPACTware.CSETTINGSUSER, clsPACTware.CSETTINGSITEMVIEW2, viewisvisible);

                try
                {
                    this.mPWPOUIKernel.RemoveEventSink(this);
                }
                catch
                {
                }
            }
            this.mPWPOUIKernel = null;
            this.mPWKernel = null;
            this.mMainLanguage = null;
            this.mPWErrorHandler = null;
            modDebug.Dispose();

            functionReturnValue = true;


            modDebug.TraceOut();
            return functionReturnValue;
        }

        /// <summary>
        /// Only the standard add-in type with the unload tag does anything: it looks up the stored
        /// window and calls its Unload, and it ignores a failed lookup. Every call returns an empty
        /// string.
        /// </summary>
        public string StartApplication(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            string functionReturnValue = "";
            modDebug.TraceIn();

            switch (typ)
            {
                case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD:
                    switch (typinfo)
                    {
                        case CUIDiagnosisSTATEVIEWUNLOAD:
                            if (this.mDiagnosisStateViewWndId != "")
                            {
                                IPACTwareWindow wnd;
                                try
                                {
                                    wnd = this.mPWPOWindowCol.Item(this.mDiagnosisStateViewWndId);
                                }
                                catch
                                {
                                    wnd = null;
                                }
                                if (wnd != null)
                                {
                                    wnd.Unload();
                                }
                            }
                            break;
                    }
                    break;
            }

            modDebug.TraceOut();
            return functionReturnValue;
        }

        /// <summary>
        /// For the View menu it builds a single item whose second argument is true while a window
        /// id is stored and whose tag toggles between unload and load. Any other menu type returns
        /// null.
        /// </summary>
        public IPACTwareMenu GetMenu(PACTwareEnumMenuTyp typ, IPACTwareProjectNode node)
        {
            IPACTwareMenu functionReturnValue = null;
            modDebug.TraceIn();

            clsMenu menu = null;
            clsMenuItem item;

            switch (typ)
            {
                case PACTwareEnumMenuTyp.ID_MENU_VIEW:
                    menu = new clsMenu();
                    item = new clsMenuItem(this.mMenuDiagnosisStateViewStr, 
                                           this.mDiagnosisStateViewWndId != "", 
                                           true, 
                                           null,
                                           null,
                                           PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD,
                                           this.mDiagnosisStateViewWndId != "" ? AddinBase.CUIDiagnosisSTATEVIEWUNLOAD : AddinBase.CUIDiagnosisSTATEVIEWLOAD);
                    menu.Add(item);
                    break;
            }

            functionReturnValue = menu;

            modDebug.TraceOut();
            return functionReturnValue;
        }


        /// <summary>
        /// Always reports that nothing was terminated.
        /// </summary>
        public bool TerminateApplication(string refid)
        {
            return false;
        }
        #endregion

        #region Properties

        /// <summary>
        /// The getter reads mMainLanguage, so it throws NullReferenceException before Initialise or
        /// after Unload. The setter switches the LCID and reloads the two localized strings, with
        /// English text used as defaults when a key is missing.
        /// </summary>
        public int Language
        {
            get
            {
                return this.mMainLanguage.SelectedLCID;
            }
            set
            {
                modDebug.TraceIn();
                string classname = "AddinBase";

                this.mMainLanguage.SetLanguageLcid(value, true);

                this.mNameStr = this.mMainLanguage.GetString(classname, classname, "Diagnosis state view");
                this.mMenuDiagnosisStateViewStr = this.mMainLanguage.GetString(classname, "MenuViewDiagnosisStateView", "&Diagnosis state view");

                modDebug.TraceOut();
            }
        }


        /// <summary>
        /// Filter settings for the current-state grid and the history grid, kept on the add-in
        /// instance; both are null until assigned.
        /// </summary>
        public PWDiagnosisStateView.GUI.FilterSettings FilterSettingsCurrentStateGrid
        {
            get;
            set;
        }

        public PWDiagnosisStateView.GUI.FilterSettings FilterSettingsHistoryStateGrid
        {
            get;
            set;
        }
        #endregion

        #region IPACTwareAddinKernel Members


        /// <summary>
        /// The load tag maps to the view control and the About type maps to the about control
        /// whatever typinfo is passed; every other combination returns an empty string.
        /// </summary>
        public string GetUserInterfaceProgId(PACTwareEnumUserinterfaceType typ, string typinfo)
        {
            string functionReturnValue = "";
            modDebug.TraceIn();

            switch (typ)
            {
                case PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD:
                    switch (typinfo)
                    {
                        case CUIDiagnosisSTATEVIEWLOAD:
                            functionReturnValue = "PWDiagnosisStateView.GUI.ctrlDiagnosisStateView";
                            break;
                    }
                    break;
                case PACTwareEnumUserinterfaceType.PW_FRM_ABOUT:
                    functionReturnValue = "PWDiagnosisStateView.GUI.ctrlAbout";
                    break;
            }

            modDebug.TraceOut();
            return functionReturnValue;
        }

        #endregion
    
        #region IPACTwareUIKernelEvents Members

        /// <summary>
        /// Reopens the view when the flag saved by Unload is "1" after trimming; a missing setting
        /// defaults to "0", which leaves the view closed.
        /// </summary>
        public void OnInitialisedFinished()
        {
            modDebug.TraceIn();

            if (clsRegistry.GetSettingExt(clsRegistry.CREGPATHUSER, clsPACTware.CSETTINGSUSER, clsPACTware.CSETTINGSITEMVIEW2, "0").Trim() == "1")
            {
                this.mPWPOUIKernel.ShowWindow(this, PACTwareEnumUserinterfaceType.PW_FRM_ADDIN_STANDARD, CUIDiagnosisSTATEVIEWLOAD);
            }

            modDebug.TraceOut();
        }

        /// <summary>
        /// The remaining UI kernel events are received but not used.
        /// </summary>
        public void OnShowDeviceMenu(string seqid, IPACTwareMenuItem item)
        {
        }

        public void OnShowModalWindow(string seqid, IPACTwareWindow wnd)
        {
        }

        public void OnShowProgressWindow(string seqid, IPACTwareWindow wnd)
        {
        }

        public void OnShowWindow(string seqid, IPACTwareWindow wnd)
        {
        }
        #endregion
    }

}
