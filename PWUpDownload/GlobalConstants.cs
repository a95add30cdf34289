/*
 * Groups string constants for the add-in: registry key paths and value names, class and grid
 * identifiers, a version string, node function names, and messages about registering node
 * functions on project events.
 */
using System.Windows.Forms;
using PWID;


namespace PWUpDownload
{
    /// <summary>
    /// All constant strings that are used in the app
    /// </summary>
    struct GlobalConstants
    {
        //Registry Paths
        public const string CREG_PACTWARE = @"Software\PACTware\PACTware 4.0\";
        /// <summary>
        /// This name is appended to the PACTware registry key to form the current-user settings
        /// path below.
        /// </summary>
        public const string CSETTINGS = "Settings";
        public const string CWINDOWS = "Windows";

        //ClassUUIDS
        public const string CCLASSUUID_AddinBase = "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}";
        public const string CCLASSUUID_ctrlAbout = "{687F5D98-3D8D-40b8-9E32-D690E1BF1438}";

        public const string CVERSION = "4.1.0.41";

        //Functions
        public const string CCONNECTFUNCTION = "Connect Nodefunction";
        public const string CDISCONNECTFUNCTION = "Disconnect Nodefunction";
        public const string CDOWNLOADFUNCTION = "Download Nodefunction";
        public const string CUPLOADFUNCTION = "Upload Nodefunction";
        
        //Registry Paths
        public const string CREG_PATH_CURRENTUSER_SETTINGS = @"Software\PACTware\PACTware 4.0\" + CSETTINGS;

        //FlexGrid Attributes
        public const string CREG_COL_SORT = "ColSort";
        /// <summary>
        /// These are the value names for a grid's sort column, sort order and column widths, and
        /// for a window's position and size.
        /// </summary>
        public const string CREG_COL_SORT_ORDER = "ColSortOrder";
        public const string CREG_COLWIDTH = "ColWidth";
        public const string CREG_POSITION_X = "Position_X";
        public const string CREG_POSITION_Y = "Position_Y";
        public const string CREG_WIDTH = "Width";
        public const string CREG_HEIGHT = "Height";

        //UUIDs
        public const string CUUID_FlexGridProtocols = "{8E89ECF6-30DC-4546-98C6-F1CC3160A87B}";
        public const string CUUID_FlexGridTree = "{CF53A832-AB1D-40ff-9FA1-E126755C221C}";

        /// <summary>
        /// This can use CPWADDIN before its declaration because the compiler resolves constants
        /// regardless of order, so the path ends in PWADDIN.
        /// </summary>
        public const string CREG_PATH_HKEYLOCALMACHINE = @"Software\PACTware\PACTware 4.0\" + CPWADDIN;
        public const string CPWADDIN = "PWADDIN";

        //Node Functions
        public const string NodeFunctionRegisteredText = "UpDownloadManager: +REGISTERED node function on project events.";
        public const string NodeFunctionUnregisteredText = "UpDownloadManager: -UNREGISTERED node function from project events.";
    }
}
