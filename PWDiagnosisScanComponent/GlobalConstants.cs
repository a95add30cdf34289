using Microsoft.Win32;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// gathers static constants
    /// </summary>
    public class GlobalConstants
    {
        #region CONSTANTS

        /// <summary>
        /// Value indicates, that the specifies index is one based.
        /// </summary>
        public const int ONE_BASED_INDEX = 1;

        /// <summary>
        /// GUID of the FDT object
        /// </summary>
        public const string FDT_OBJECT_ID = "{000B4E73-6DAD-463d-83C2-5E9F886A113E}";

        /// <summary>
        /// GUID of the HART protocol object
        /// </summary>
        public const string HART_OBJECT_ID = "{AE54421D-842D-4d50-9DF6-E1CBA1AA5D8C}";

        /// <summary>
        /// hard coded ID of the hart protocol
        /// </summary>
        public const string HART_PROTOCOL_ID = "036D1498-387B-11D4-86E1-00E0987270B9";

        /// <summary>
        /// GUID of the PROFIBUS protocol object in PACTware.
        /// </summary>
        public const string PROFIBUS_OBJECT_ID = "{508EA11E-D921-48c9-8B96-C71921E88A18}";

        /// <summary>
        /// hard coded ID of the profibus protocol
        /// </summary>
        public const string PROFIBUS_PROTOCOL_ID = "036D1499-387B-11D4-86E1-00E0987270B9";

        /// <summary>
        /// element name to retrieve extract Slaveaddress from communication request or response XML
        /// </summary>
        public const string SLAVE_ADDRESS_XPATH = "x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress";

        /// <summary>
        /// Attribute name of an element which contains the Slaveaddress needed for Profibus.
        /// </summary>
        public const string SLAVE_ADDRESS_ATTRIBUTE_NAME = "slaveAddress";

        /// <summary>
        /// XPath of the master-slave bus element, an alternative place for the slave address; the
        /// "x" prefix must be bound to the FDT namespace by the caller's namespace manager.
        /// </summary>
        public const string SLAVE_ADDRESS_MASTERSLAVEBUS_XPATH = "x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus";
        /// <summary>
        /// Attribute on the MasterSlaveBus element that holds the address.
        /// </summary>
        public const string SLAVE_ADDRESS_MASTERSLAVEBUS_ATTR_NAME = "busAddress";

        /// <summary>
        /// the element name to retrieve the FDT Tag
        /// </summary>
        public const string FDT_TAG_XPATH = "x:FDT/x:DtmDevice";

        /// <summary>
        /// the element attribute name to retrieve the FDT Tag
        /// </summary>
        public const string FDT_TAG_ATTRIBUTE_NAME = "fdt:tag";

        /// <summary>
        /// the element XPath to retrieve the communication reference
        /// </summary>
        public const string COMMUNICATION_REF_XPATH = "x:FDT/x:ConnectResponse";

        /// <summary>
        /// the element attribute name to retrieve the communication reference
        /// </summary>
        public const string COMMUNICATION_REF_ATTRIBUTE_NAME = "communicationReference";

        /// <summary>
        /// the element XPath to retrieve the device status of the HART protocol
        /// </summary>
        public const string HART_STATUS_XPATH = "x:FDT/x:DataExchangeResponse/x:Status";

        /// <summary>
        /// the element attribute name to retrieve the device status
        /// </summary>
        public const string DEVICE_STATUS_ATTRIBUTE_NAME = "deviceStatus";

        /// <summary>
        /// Placeholder for the PACTware installation path
        /// </summary>
        public const string CPACTWARE_PATH_PLACEHOLDER = "$(PACTwarePath)";

        /// <summary>
        /// Name of the log file
        /// </summary>
        public const string CLOGGING_FILE = CPACTWARE_PATH_PLACEHOLDER + @"\ScanComponents.log";

        /// <summary>
        /// sub key of the pactware registry entry for logging
        /// </summary>
        public const string CREG_KEYNAME_IsLogEnabled = @"HKEY_LOCAL_MACHINE\SOFTWARE\PACTware\PACTware 4.0\DiagnosisScan";

        /// <summary>
        /// sub key of the pactware registry entry for logging
        /// </summary>
        public const string CREG_DIAGNOSIS_SCAN = @"SOFTWARE\PACTware\PACTware 4.0\DiagnosisScan";

        /// <summary>
        /// name of the registry entry to enable/disable logging
        /// </summary>
        public const string CREG_VALUENAME_ISLOGENABLED = "IsLogEnabled";

        /// <summary>
        /// Appended to error entries so the reader looks at the preceding RESPONSE entry, which
        /// holds the XML itself.
        /// </summary>
        public const string MESSAGE_CheckResponseLog = "Check response xml in above RESPONSE log entry.";

        /// <summary>
        /// Logged when a response arrives after the communication was cancelled; such a response is
        /// dropped.
        /// </summary>
        public const string MESSAGE_CommunicationAlreadyCancelled = "The communication has been already cancelled! This response will not be processed any further!";

        /// <summary>
        /// Used when no DTM name is known; the device is then treated as not supported rather than
        /// failing the scan.
        /// </summary>
        public const string DiagnosisScanErrorMessage = @"An error occurred during diagnosis scan for a device! The device state for this device is regarded as not supported.";

        /// <summary>
        /// Format string whose {0} takes the DTM name.
        /// </summary>
        public const string DiagnosisScanErrorMessageDTM = @"An error occurred during diagnosis scan of DTM '{0}'! The device state for this DTM is regarded as not supported.";


        /// <summary>
        /// Cached once opened and never disposed, so the same key object lives for the process.
        /// </summary>
        private static RegistryKey mCREGKEY_DIAGNOSIS_SCAN = null;
        /// <summary>
        /// Read-only handle to the DiagnosisScan key under HKEY_LOCAL_MACHINE, or null when the key
        /// does not exist.
        /// </summary>
        public static RegistryKey CREGKEY_DIAGNOSIS_SCAN
        {
            get
            {
                // A missing key leaves the field null, so every later call tries to open it again.
                if (mCREGKEY_DIAGNOSIS_SCAN == null)
                {
                    RegistryKey hklm = Registry.LocalMachine;
                    mCREGKEY_DIAGNOSIS_SCAN = hklm.OpenSubKey(CREG_DIAGNOSIS_SCAN);
                }
                return mCREGKEY_DIAGNOSIS_SCAN;
            }
        }

        /// <summary>
        /// Cached after the first read; changing the registry value takes effect only after a
        /// restart of the process.
        /// </summary>
        private static bool? mIsLogEnabled = null;
        /// <summary>
        /// determines if a FDT request or response has to be written to a log file
        /// </summary>
        public static bool IsLogEnabled
        {
            get
            {
                if (mIsLogEnabled == null)
                {
                    try
                    {
                        RegistryKey hklm = Registry.LocalMachine;
                        // Opens read-only; when the key is missing thisKey is null and the next
                        // line throws, which the catch turns into false.
                        RegistryKey thisKey = hklm.OpenSubKey(CREG_DIAGNOSIS_SCAN, false);
                        // Only a string value counts; a DWORD value fails the "as string" cast,
                        // gives null and so disables logging.
                        string value = thisKey.GetValue(CREG_VALUENAME_ISLOGENABLED) as string;
                        if (string.IsNullOrEmpty(value))
                        {
                            mIsLogEnabled = false;
                        }
                        else
                        {
                            // Only the exact text "1" enables logging; "true" or " 1" disable it.
                            mIsLogEnabled = (value == "1");
                        }
                    }
                    catch
                    {
                        // Any registry failure, including missing rights, means logging stays off
                        // for the process lifetime.
                        mIsLogEnabled = false;
                    }
                }
                return mIsLogEnabled.Value;
            }
        }

        #endregion CONSTANTS
    }
}
