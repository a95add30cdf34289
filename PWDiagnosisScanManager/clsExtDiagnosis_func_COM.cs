/*
 * Holds shared constants for registry lookups, DTM parameter XML parsing and timeouts, plus static
 * slots for kernel services used by the rest of the program. The diagnosis scan registry key is
 * opened from HKEY_LOCAL_MACHINE on first access and cached in a static field. The static service
 * fields start null, so they must be assigned before any code reads them.
 */
using System;
using System.Windows.Forms;
using System.Timers;
using System.IO;

namespace PWDiagnosisScanManager
{
    /// <summary>The GlobalConstants class provides global constants for the project</summary>
    class GlobalConstants
    {
        internal const int MAX_RESPONSE_WAIT_TIME_DEFAULT = 15000;
        public const string CVERSION = "4.0";
        public const string CPACTWARE_PATH_PLACEHOLDER = "$(PACTwarePath)";
        public const string CREG_VALUENAME_OBJECT = "Object";
        public const string CREG_VALUENAME_PATH = "Path";
        public const string CREG_KEYNAME_SUPPORTED = "Supported";
        public const string CREG_VALUENAME_FDTTYPE = "FDTTYPE";
        public const string CREG_VALUENAME_PROT = "PROT";
        public const string CREG_VALUENAME_DEVICE = "DEVICE";
        public const string CREG_VALUENAME_FDTVERSION_121 = "FDT_1_2_1";
        /// <summary>
        /// Subkey path relative to HKEY_LOCAL_MACHINE, opened by CREGKEY_DIAGNOSIS_SCAN below.
        /// </summary>
        public const string CREG_DIAGNOSIS_SCAN = "SOFTWARE\\PACTware\\PACTware 4.0\\DiagnosisScan";

        /// <summary>
        /// The path uses the prefixes "x" and "fdt", so evaluating it needs a namespace manager
        /// that binds both.
        /// </summary>
        internal const string DTM_PARAMETER_XML_BUS_CATEGORY_XPATH = "x:FDT/fdt:DtmDeviceType/fdt:BusCategories/fdt:BusCategory";
        internal const string BUS_CATEGORY_ATTRIBUTE_NAME = "busCategory";

        internal const int ONE_BASED_INDEX = 1;

        private static Microsoft.Win32.RegistryKey mCREGKEY_DIAGNOSIS_SCAN;
        public static Microsoft.Win32.RegistryKey CREGKEY_DIAGNOSIS_SCAN
        {
            get
            {
                // OpenSubKey returns null when the key does not exist, so a missing key is looked
                // up again on every access instead of being cached.
                if (mCREGKEY_DIAGNOSIS_SCAN == null)
                {
                    // Opened without the writable flag, so it is read-only, and the cached key is
                    // never closed here.
                    mCREGKEY_DIAGNOSIS_SCAN = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CREG_DIAGNOSIS_SCAN);
                }
                return mCREGKEY_DIAGNOSIS_SCAN;
            }
        }
    }

    /// <summary>The GlobalVariables class provides global variables for the project</summary>
    internal sealed class GlobalVariables
    {
        public static PWID.IPACTwareErrorHandler PWErrorHandler;
        public static PWUtil4.clsPACTware PWStandardFunctionality;
        public static PWID.IPACTwareLog3 PWLog3;
    }      
}
