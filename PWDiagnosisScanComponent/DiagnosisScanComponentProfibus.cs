/*
 * Runs a PROFIBUS DP/PA diagnosis scan as a chain of FDT DPV1 requests, where the handler for each
 * reply starts the next request. After connecting, it writes a four-byte PA selector to slot 0,
 * index 255, reads it back to confirm a PA profile, reads the directory header at slot 1, index 0,
 * and then reads each directory entry in turn. From those entries it finds the Physical Block,
 * checks the block's profile revision, reads its diagnosis parameter and disconnects.
 * OnTransactionResponse routes each reply by its response node and its slot and index, so the
 * fields holding directory indices, block offset, collected entry hex and Physical Block location
 * carry the scan's progress between handlers. A request that cannot be started throws unless the
 * scan is canceled, and an unsupported profile raises ProfibusProfileNotSupportedException.
 */
using System;
using System.Text;
using System.Xml;
using PWID;
using PWUtil4;
using PWDiagnosisScanComponent.Logging;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Extended DiagnosisScanComponentBase for PROFIBUS-DP/PA
    /// </summary>
    public class DiagnosisScanComponentProfibus : DiagnosisScanComponentProtocolBase
    {
        #region Constants
        /// <summary>
        /// Sent as the api attribute of both the connect request and the disconnect request.
        /// </summary>
        private const int mAPI = 0;
        /// <summary>
        /// Byte offset inside the directory header where the 16-bit index of the last directory
        /// entry starts.
        /// </summary>
        private const int mNUM_DIR_OBJ = 4;
        /// <summary>
        /// Byte offset inside the directory header where the 16-bit block offset starts; that
        /// offset counts 4-byte entries into the collected directory entries.
        /// </summary>
        private const int mNUM_COMP_LIST_DIR_ENTRY = 10;
        /// <summary>
        /// Slot used for the directory header read and for every directory entry read.
        /// </summary>
        private const int mDIRECTORY_SLOT = 1;
        /// <summary>
        /// The header is read at index 0, and entries are read from index 1 upward, so header and
        /// entry replies never share an index.
        /// </summary>
        private const int mDIRECTORY_START_INDEX = 0;
        /// <summary>
        /// Slot of the PA selector write and read-back, which both use index mINDEX_255.
        /// </summary>
        private const int mPHYSICAL_BLOCK_SLOT = 0;
        private const int mPHYSICAL_BLOCK_FIRST_PARAM_INDEX = 16;
        private const int mBLOCK_OBJECT_RELATIVE_INDEX = 0;
        /// <summary>
        /// Added to the Physical Block's first parameter index to get the index of the diagnosis
        /// parameter.
        /// </summary>
        private const int mDIAGNOSIS_RELATIVE_INDEX = 13;
        /// <summary>
        /// Byte position of the profile revision inside the block object returned by the first
        /// Physical Block parameter read.
        /// </summary>
        private const int mPROFILE_REV_NUMBER_MAIN_INDEX = 12;

        private const string mCOMMUNICATION_DATA_XPATH_READ_RESPONSE = "x:FDT/x:ReadResponse/fdt:CommunicationData";
        private const string mWRITE_RESPONSE_NODE_XPATH = "x:FDT/x:WriteResponse";
        private const string mREAD_RESPONSE_NODE_XPATH = "x:FDT/x:ReadResponse";

        private const string mBYTE_ARRAY_ATTRIBUTE_NAME = "byteArray";
        private const string mERROR_CODE_ATTRIBUTE_NAME = "errorCode";
        private const string mSLOT_ATTRIBUTE_NAME = "slot";
        private const string mINDEX_ATTRIBUTE_NAME = "index";

        /// <summary>
        /// Lowest accepted profile revision byte; the block object must report at least this value
        /// before the diagnosis is read.
        /// </summary>
        private const int mMINIMUM_PROFILE_NUMBER = 3;

        private const int mINDEX_255 = 255;
        /// <summary>
        /// Each directory entry occupies four bytes: the slot byte first, then the index byte.
        /// </summary>
        private const int mBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY = 4;

        /// <summary>
        /// Written to slot 0, index 255 after connecting, and later compared with the first four
        /// bytes read back from the same place.
        /// </summary>
        private byte[] mPA_BYTES_TO_WRITE = new byte[]
                                                {
                                                    0x08, //- Applic. Type (Enum 852 ‘PA Device without segmentation’)
                                                    0x00, //- Spare
                                                    0xFD, //- Version Id high
                                                    0xE8  //- Version Id low
                                                };

        #endregion Constants

        #region Fields

        /// <summary>
        /// Holds the block offset
        /// </summary>
        private int mBlockOffset;

        /// <summary>
        /// Index of the directory entry currently requested; it is reset to 1 when the header
        /// arrives and increases by one for each entry reply.
        /// </summary>
        private int mCurrentDirectoryIndex = 1;
        /// <summary>
        /// Last directory entry index, taken from the header; entry reads stop once a reply with
        /// this index arrives.
        /// </summary>
        private int mLastDirectoryEntryIndex = 1;
        /// <summary>
        /// Hex text of all directory entry replies, appended in order, so byte n of the entries
        /// sits at characters 2n and 2n+1.
        /// </summary>
        private StringBuilder mDirectoryEntriesResponses = new StringBuilder();
        /// <summary>
        /// -1 until computed from the directory entries; the response classifiers compare incoming
        /// slots with this value.
        /// </summary>
        private int mPhysicalBlockSlot = -1;
        /// <summary>
        /// -1 until computed from the directory entries; the diagnosis parameter index is this
        /// value plus 13.
        /// </summary>
        private int mFirstParamIndexInPhysicalBlock = -1;

        #endregion Fields

        #region Constructors
        /// <summary>
        /// Default constructor
        /// </summary>
        public DiagnosisScanComponentProfibus()
            : base()
        {
        }

        /// <summary>
        /// Constructor for creating with initial main language
        /// </summary>
        /// <param name="mainLanguage">Initial language to set</param>
        public DiagnosisScanComponentProfibus(clsLanguage mainLanguage)
            : base(mainLanguage)
        {
        }

        #endregion Constructors

        #region Protocol specific members

        /// <summary>
        /// IPACTwareDescriptor id of the DTM.
        /// </summary>
        /// <remarks>
        /// You can use Visual Studio 2010 Tools > Create Guid and generate a GUID with registry format
        /// For example, 97BCB731-801D-4062-8FC9-F039EEDC9070 => {97BCB731-801D-4062-8FC9-F039EEDC9070}
        /// </remarks>
        public override string IPACTwareDescriptor_id
        {
            get { return GlobalConstants.PROFIBUS_OBJECT_ID; }
        }

        /// <summary>
        /// The protocol id of PA DTM protocol.
        /// </summary>
        /// <remarks>
        /// This protocol id will be used to check
        /// if a provider component for the DTM
        /// is already installed, so it should not
        /// be changed!
        /// </remarks>
        protected override string ProtocolId
        {
            get { return GlobalConstants.PROFIBUS_PROTOCOL_ID; }
        }

        /// <summary>
        /// Creation of the PROFIBUS spectific XML during Abort()
        /// </summary>
        /// <param name="communicationReference"> Gives the appropriate communication reference that"PROXY"
        /// received in the response during the connection.</param>
        /// <returns>The created abort request xml.</returns>
        protected override string CreateProtocolSpecificAbort(string communicationReference)
        {
            StringBuilder abortXml = new StringBuilder();
            abortXml.Append("<?xml version=\"1.0\"?>");
            abortXml.Append("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            abortXml.Append("<Abort");
            // The communicationReference attribute is written only when a reference exists; with a
            // null or empty reference the element closes as a bare <Abort/>.
            if (!String.IsNullOrEmpty(communicationReference))
            {
                abortXml.Append(" communicationReference=\""
                    + communicationReference + "\"/>");
            }
            else
            {
                abortXml.Append("/>");
            }
            abortXml.Append("</FDT>");
            return abortXml.ToString();
        }

        protected override string CreateProtocolSpecificConnectRequest(string fdtTag, int slaveAddress)
        {
            // For PROFIBUS DTM (against "FdtDpmPa.dll") you have to create:
            StringBuilder connectXml = new StringBuilder();
            connectXml.Append("<?xml version=\"1.0\"?>");
            connectXml.Append("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            // For example, slaveAddress 5 yields <ConnectRequest api="0" busAddress="5"/> inside
            // the FDT root element.
            connectXml.Append("<ConnectRequest api=\"" + mAPI + "\" busAddress=\"" + slaveAddress + "\"/>");
            connectXml.Append("</FDT>");
            return connectXml.ToString();
        }

        protected override string GetCommunicationReference(string connectResponseXml)
        {
            string communicationReference = null;
            // The connect response is loaded into a clsXml document, and the attribute is read
            // from the node found by the shared communication-reference XPath.
            clsXml responseXmlDoc = new clsXml();
            responseXmlDoc.XmlStream = connectResponseXml;
            XmlNode connectResponseNode = responseXmlDoc.SelectSingleNode(GlobalConstants.COMMUNICATION_REF_XPATH);
            communicationReference = XmlUtil.GetAttributeValue(connectResponseNode, GlobalConstants.COMMUNICATION_REF_ATTRIBUTE_NAME);
            return communicationReference;
        }

        protected override string CreateProtocolSpecificDisconnectRequest(string communicationReference)
        {
            StringBuilder disconnectXml = new StringBuilder();
            disconnectXml.Append("<?xml version=\"1.0\"?>");
            disconnectXml.Append("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            // The bus address comes from the mSlaveAddress field rather than from a parameter, so
            // that field must still hold the connected slave's address.
            disconnectXml.Append("<DisconnectRequest api=\"" + mAPI + "\" busAddress=\"" + mSlaveAddress + "\" communicationReference=\"" + communicationReference + "\"/>");
            disconnectXml.Append("</FDT>");
            return disconnectXml.ToString();
        }

        #endregion Protocol specific members

        #region Transaction handling

        /// <summary>
        /// This is the first step of the scan, and it uses the reference passed in; every later
        /// request uses the mCommunicationReference field instead.
        /// </summary>
        protected override void OnConnectResponse(string response, string communicationReference)
        {
            // The reply to this write arrives in OnTransactionResponse as a WriteResponse, which
            // starts the read-back of the same slot and index.
            string writeXml = CreateWriteRequest(mPHYSICAL_BLOCK_SLOT, mINDEX_255, communicationReference,
                                                 mPA_BYTES_TO_WRITE);

            // Run TransactionRequest
            if (!string.IsNullOrEmpty(writeXml))
            {
                // Every request in this class replaces mCurrentRequestId with a fresh upper-case
                // GUID and writes it to the request log.
                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to write PA Profile bytes '0800FDE8')",
                               invokeId, writeXml, this);
                bool transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, writeXml);

                // When the scan is canceled, a failed start returns quietly; no further request is
                // sent, so the chain simply ends.
                if (!transactionRequestSucceeded && !IsCanceled)
                {
                    string errorMsg = string.Format("Error: TransactionRequest for DTM '{0}'could not be started.",
                                                    mAssociatedProjectNode.Caption);
                    Log.Error(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to write PA Profile bytes '0800FDE8')",
                              errorMsg, writeXml, this);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                string errorMsg =
                    string.Format(
                        "Error occured on creating transaction request xml in IFdtCommunicationEvents.OnConnectResponse for DTM '{0}'!",
                        mAssociatedProjectNode.Caption);
                throw new Exception(errorMsg);
            }
        }

        /// <summary>
        /// Creates the dp v1 write request.
        /// </summary>
        /// <param name="slot">The slot.</param>
        /// <param name="index">The index.</param>
        /// <param name="communicationReference">The communication reference.</param>
        /// <param name="dataToWrite">The data to write.</param>
        /// <returns></returns>
        private string CreateWriteRequest(int slot, int index, string communicationReference, byte[] dataToWrite)
        {
            StringBuilder writeRequest = new StringBuilder();
            writeRequest.Append("<?xml version=\"1.0\"?>");
            writeRequest.Append("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            // Slot, index and reference are inserted verbatim into the attribute values.
            writeRequest.Append(String.Format("<WriteRequest slot=\"{0}\" index=\"{1}\" communicationReference=\"{2}\">", slot, index, communicationReference));

            StringBuilder hexDataToWrite = new StringBuilder();
            foreach (byte singleByte in dataToWrite)
            {
                // Each byte becomes two lower-case hex digits, so mPA_BYTES_TO_WRITE is sent as
                // byteArray="0800fde8".
                hexDataToWrite.Append(singleByte.ToString("x2"));
            }

            writeRequest.AppendFormat("<fdt:CommunicationData byteArray=\"{0}\"/>", hexDataToWrite);
            writeRequest.Append("</WriteRequest>");
            writeRequest.Append("</FDT>");

            return writeRequest.ToString();
        }

        /// <summary>
        /// Creates and sends a transaction read request for reading the first parameter of the Physical Block
        /// </summary>
        /// <param name="communicationReference"></param>
        private void PhysicalBlockFirstParamReadRequest(string communicationReference)
        {
            // Must run only after every directory entry reply has been appended, because both
            // values are read from mDirectoryEntriesResponses.
            mPhysicalBlockSlot = GetPhysicalBlockSlot();
            mFirstParamIndexInPhysicalBlock = GetFirstParamOfPhysicalBlock();

            string readXml = CreateReadRequest(mPhysicalBlockSlot, mFirstParamIndexInPhysicalBlock, communicationReference);

            // CreateReadRequest always returns text, so this test rests on the -1 results, which
            // occur when the collected entry hex is too short to reach the block offset's bytes.
            if (!String.IsNullOrEmpty(readXml) && (mPhysicalBlockSlot != -1) && (mFirstParamIndexInPhysicalBlock != -1))
            {
                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read Block Object from Physical Block)",
                               invokeId, readXml, this);
                bool transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, readXml);

                if (!transactionRequestSucceeded && !IsCanceled)
                {
                    string errorMsg =
                        string.Format("Error: TransactionRequest for DTM '{0}'could not be started.",
                                      mAssociatedProjectNode.Caption);
                    Log.Error(mAssociatedProjectNode,
                              FDTCALL_TransactionRequest + " (Trying to read Block Object from Physical Block)", errorMsg,
                              readXml, this);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                string errorMsg =
                    String.Format(
                        "Error occured on creating transaction request xml in IFdtCommunicationEvents.OnConnectResponse for DTM '{0}'!",
                        mAssociatedProjectNode.Caption);
                throw new Exception(errorMsg);
            }
        }

        /// <summary>
        /// Calculates the value of the first parameter of the physical block from the appropriate 
        /// value received in the composite list directory entries 
        /// </summary>
        /// <returns></returns>
        private int GetFirstParamOfPhysicalBlock()
        {
            // The index byte directly follows the slot byte of the same entry; with mBlockOffset
            // 2, byteIndex is 9, which reads characters 18 and 19.
            int byteIndex = (mBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY * mBlockOffset + 1 /* nr of index */);
            return GetValueFromDirectoryEntries(byteIndex);
        }

        /// <summary>
        /// Calculates the value for the slot of the physical block
        /// </summary>
        /// <returns></returns>
        private int GetPhysicalBlockSlot()
        {
            // The slot is the first byte of the entry at the block offset; with mBlockOffset 2,
            // byteIndex is 8, which reads characters 16 and 17.
            int byteIndex = (mBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY * mBlockOffset);
            return GetValueFromDirectoryEntries(byteIndex);
        }

        /// <summary>
        /// Retrieves the value of the directory entry found in the appropriate position from the 
        /// according string received with the composite list directory entries responses
        /// </summary>
        /// <param name="byteIndex"></param>
        /// <returns></returns>
        private int GetValueFromDirectoryEntries(int byteIndex)
        {
            // Stays -1 when no entries were collected or when the requested byte lies past the end
            // of the collected text.
            int value = -1;

            if ((mDirectoryEntriesResponses != null) && (mDirectoryEntriesResponses.Length > 0))
            {
                String directoryEntries = mDirectoryEntriesResponses.ToString();

                // Two hex characters per byte, so byte 8 starts at character 16.
                int valueStartCharIndex = (byteIndex * 2);

                // Both characters of the byte must be present; for example, a 16-character string
                // cannot supply byte 8.
                if (directoryEntries.Length > valueStartCharIndex + 1)
                {
                    string hexValueString = directoryEntries.Substring(valueStartCharIndex, 2);

                    // A pair that is not valid hex makes int.Parse throw a FormatException, which
                    // propagates to the caller.
                    value = int.Parse(hexValueString, System.Globalization.NumberStyles.HexNumber);
                }
            }

            return value;
        }

        /// <summary>
        /// A ReadResponse node takes precedence; only when it is absent is a WriteResponse looked
        /// for. A reply with neither node throws an XmlException, and an empty reply throws an
        /// Exception.
        /// </summary>
        protected override void OnTransactionResponse(string response){
            if (!String.IsNullOrEmpty(response)) {
                clsXml transactionResponseXmlDoc = new clsXml();
                transactionResponseXmlDoc.XmlStream = response;

                XmlNode readResponseNode = transactionResponseXmlDoc.SelectSingleNode(mREAD_RESPONSE_NODE_XPATH);

                if (readResponseNode == null){ 
                    XmlNode writeResponseNode = transactionResponseXmlDoc.SelectSingleNode(mWRITE_RESPONSE_NODE_XPATH) ;
                    if (writeResponseNode != null) {
                        OnTransactionWriteResponse(response, transactionResponseXmlDoc, writeResponseNode) ; 
                        return; // !!!
					}
					else {
						string errorMessage = string.Format("No response node (ReadResponse or WriteResponse) found in transaction response xml of DTM '{0}'.", mAssociatedProjectNode.Caption);
						throw new System.Xml.XmlException(errorMessage);
					}
				}
				else{
					OnTransactionReadResponse(response, transactionResponseXmlDoc, readResponseNode);
                }
			}
			else
			{
				string errorMsg = string.Format("Error occured in OnTransactionResponse of DTM '{0}': response xml is empty!", mAssociatedProjectNode.Caption);
				throw new Exception(errorMsg);
			}

        }

        private void OnTransactionReadResponse(string response, clsXml transactionResponseXmlDoc, XmlNode readResponseNode)
        {
           

            // Select the byteArray attribute of the CommunicationData node
            XmlNode communicationDataNode = transactionResponseXmlDoc.SelectSingleNode(mCOMMUNICATION_DATA_XPATH_READ_RESPONSE);
            // Every read reply must carry a CommunicationData node; without one, the reply cannot
            // be classified and an XmlException is thrown.
            if (communicationDataNode != null)
            {
                // The slot and index echoed in the reply are the only information used to decide
                // which step of the scan this reply answers.
                int slot = XmlUtil.GetAttributeValueAsInt32(readResponseNode, mSLOT_ATTRIBUTE_NAME);
                int index = XmlUtil.GetAttributeValueAsInt32(readResponseNode, mINDEX_ATTRIBUTE_NAME);

                // The tests run in this order and the first match wins, so a reply is treated as a
                // directory entry before it is compared with the Physical Block location.
                if (IsPaProfileAvailableReadResponse(slot, index))
                {
                    if (IsPaProfileAvailable(communicationDataNode))
                    {
                        // The read-back confirmed the selector, so the scan moves on to the
                        // directory header at slot 1, index 0.
                        DirectoryHeaderReadRequest(mCommunicationReference);
                    }
                    else
                    {
                        string errorMsg =
                            String.Format(
                                "PA Profile not available for DTM '{0}'. At least PA profile 3.02 is required.",
                                mAssociatedProjectNode.Caption);
                        throw new Exception(errorMsg);
                    }
                }
                else if (IsDirectoryHeaderReadResponse(slot, index))
                {
                    // Both header values are read as two-byte big-endian numbers, at byte offsets
                    // 4 and 10 of the header data.
                    mLastDirectoryEntryIndex = GetLastDirectoryEntry(communicationDataNode);
                    mBlockOffset = GetBlockOffset(communicationDataNode);
                    // Resetting the index and the collected hex ensures that a header reply always
                    // starts a new, empty set of entry reads.
                    mCurrentDirectoryIndex = 1;
                    mDirectoryEntriesResponses = new StringBuilder();

                    DirectoryEntriesReadRequest(mDIRECTORY_SLOT, mCurrentDirectoryIndex, mCommunicationReference);
                }
                else if (IsDirectoryEntriesReadResponse(slot, index))
                {
                    string directoryEntriesString = XmlUtil.GetAttributeValue(communicationDataNode, mBYTE_ARRAY_ATTRIBUTE_NAME);
                    // The raw byteArray hex is appended unchanged; GetValueFromDirectoryEntries
                    // later indexes into this concatenation.
                    mDirectoryEntriesResponses.Append(directoryEntriesString);

                    // The index here equals mCurrentDirectoryIndex, because the classifier matched
                    // on it. With a last entry of 3, entries 1, 2 and 3 are read before the
                    // Physical Block request is sent.
                    if (index < mLastDirectoryEntryIndex)
                    {
                        mCurrentDirectoryIndex++;
                        DirectoryEntriesReadRequest(mDIRECTORY_SLOT, mCurrentDirectoryIndex, mCommunicationReference);
                    }
                    else
                    {
                        PhysicalBlockFirstParamReadRequest(mCommunicationReference);
                    }
                }
                else if (IsPhysicalBlockFirstParamReadResponse(slot, index))
                {
                    // This reply holds the block object, whose revision byte decides whether the
                    // diagnosis parameter is requested.
                    DiagnosisTransactionReadRequest(response, communicationDataNode);
                }
                else if (IsDiagnosisReadResponse(slot, index))
                {
                    // The diagnosis state is stored before disconnecting, so the result exists
                    // even if the disconnect request then fails and throws.
                    UpdateDiagnosisState(communicationDataNode);
                    DisconnectRequest();
                }
                else
                {
                    // Any slot and index not matched above, including a reply that arrives out of
                    // sequence, ends the scan with an exception containing the raw response.
                    string errorMsg =
                        String.Format(
                            "Unknown/unexpected response for diagnosis scan of profibus DTM '{0}'." + Environment.NewLine + response,
                            mAssociatedProjectNode.Caption);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                string errorMessage =
                    String.Format("Node CommunicationData not found in transaction response xml of DTM '{0}'.",
                                  mAssociatedProjectNode.Caption);
                throw new XmlException(errorMessage);
            }
        }

        private void DirectoryEntriesReadRequest(int slot, int index, string communicationReference)
        {
            // Called once per directory entry, with the index taken from mCurrentDirectoryIndex.
            string directoryEntriesRequestXml = CreateReadRequest(slot, index, communicationReference);

            // Run TransactionRequest
            if (!string.IsNullOrEmpty(directoryEntriesRequestXml))
            {
                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read entry from directory)", invokeId, directoryEntriesRequestXml, this);
                bool transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, directoryEntriesRequestXml);

                if (!transactionRequestSucceeded && !IsCanceled)
                {
                    string errorMsg = string.Format("Error: TransactionRequest for DTM '{0}'could not be started.",
                                  mAssociatedProjectNode.Caption);
                    Log.Error(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read entry from directory)", errorMsg,
                              directoryEntriesRequestXml, this);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                string errorMsg =
                    string.Format(
                        "Error occured on creating transaction request xml in DirectoryEntriesReadRequest for DTM '{0}'!",
                        mAssociatedProjectNode.Caption);
                Log.Error(mAssociatedProjectNode, FDTCALL_OnConnectResponse, errorMsg, GlobalConstants.MESSAGE_CheckResponseLog, this);

                throw new Exception(errorMsg);
            }
        }

        /// <summary>
        /// Retrieves and returns the block offset from the directory header of the DTM
        /// </summary>
        /// <returns></returns>
        private int GetBlockOffset(XmlNode communicationDataNode)
        {
            // Reads bytes 10 and 11 of the header; for example, hex "0002" there gives a block
            // offset of 2.
            return GetUInt16ValueFromCommunicationDataNode(communicationDataNode, mNUM_COMP_LIST_DIR_ENTRY);
        }

        /// <summary>
        /// Retrieves and returns the block offset index of the last directory entry  
        /// from the directory header of the DTM
        /// </summary>
        /// <returns></returns>
        private int GetLastDirectoryEntry(XmlNode communicationDataNode)
        {
            // Reads bytes 4 and 5 of the header; for example, hex "0003" there means entries 1 to
            // 3 will be read.
            return GetUInt16ValueFromCommunicationDataNode(communicationDataNode, mNUM_DIR_OBJ);
        }

        private int GetUInt16ValueFromCommunicationDataNode(XmlNode communicationDataNode, int startByte)
        {
            string dataString = XmlUtil.GetAttributeValue(communicationDataNode, mBYTE_ARRAY_ATTRIBUTE_NAME);

            // Throws ArgumentException when the hex string has odd length or does not reach
            // startByte.
            byte[] sectorBytes = GetUInt16BytesFromHexString(dataString, startByte);

            // GetBytes and ToUInt16 use the same byte order, so this round trip returns exactly
            // the value parsed from the four hex characters.
            ushort value = BitConverter.ToUInt16(sectorBytes, 0);

            return value;
        }

        private byte[] GetUInt16BytesFromHexString(string data, int startByteIndex)
        {
            int byteCount = data.Length / 2;
            // Checks only that the data has even length and that the start byte lies inside it.
            if (((data.Length % 2) == 0) &&         //Length must be even for converting into byte array
                (byteCount >= (startByteIndex + 1)))
            {
                int bytesNeeded = 2;
                // Takes four hex characters starting at character startByteIndex*2; for
                // startByteIndex 4, that is characters 8 to 11.
                string needed = data.Substring(startByteIndex*2, bytesNeeded*2);

                // The four characters are parsed as a single number with the first byte most
                // significant: "0100" gives 256 and "0005" gives 5.
                return BitConverter.GetBytes(ushort.Parse(needed, System.Globalization.NumberStyles.HexNumber));
            }
            else
            {
                throw new ArgumentException(
                    String.Format("The response string '{0}' is not a valid byte array representation", data), "data");
            }
        }

        private void DirectoryHeaderReadRequest(string communicationReference)
        {
            // The header read is sent only after the PA selector has been confirmed by
            // IsPaProfileAvailable.
            string directoryHeaderRequestXml = CreateReadRequest(mDIRECTORY_SLOT, mDIRECTORY_START_INDEX, communicationReference);

            // Run TransactionRequest
            if (!string.IsNullOrEmpty(directoryHeaderRequestXml))
            {
                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read directory)", invokeId, directoryHeaderRequestXml, this);
                bool transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, directoryHeaderRequestXml);

                if (!transactionRequestSucceeded && !IsCanceled)
                {
                    string errorMsg = string.Format("Error: TransactionRequest for DTM '{0}'could not be started.",
                                  mAssociatedProjectNode.Caption);
                    Log.Error(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read directory)", errorMsg,
                              directoryHeaderRequestXml, this);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                string errorMsg =
                    string.Format(
                        "Error occured on creating transaction request xml in DirectoryHeaderReadRequest for DTM '{0}'!",
                        mAssociatedProjectNode.Caption);
                Log.Error(mAssociatedProjectNode, FDTCALL_OnConnectResponse, errorMsg, GlobalConstants.MESSAGE_CheckResponseLog, this);

                throw new Exception(errorMsg);
            }
        }

        /// <summary>
        /// Retrieves ans Returns the first 4 bytes from the data provided with the "PA Profile Available Response"
        /// and checks if it corresponds to the byte sequence '08 00 FD E8' which corresponds to a normal PA profile 
        /// which again has at least the version 3.02
        /// </summary>
        /// <param name="communicationDataNode"></param>
        /// <returns></returns>
        private bool IsPaProfileAvailable(XmlNode communicationDataNode)
        {
            bool paProfileAvailable = false;

            // A missing or empty byteArray leaves the result false, which makes the caller throw.
            string dataString = XmlUtil.GetAttributeValue(communicationDataNode, mBYTE_ARRAY_ATTRIBUTE_NAME);

            if (!String.IsNullOrEmpty(dataString))
            {
                // GetByteArray throws when the hex text has odd length.
                byte[] dataBytes = GetByteArray(dataString);

                // The data needs at least 61 bytes so that position 60 (56 plus the four selector
                // bytes) exists; shorter data counts as not available.
                if (dataBytes.Length > 56 + mPA_BYTES_TO_WRITE.Length)
                {
                    // The first four bytes must echo the written selector exactly, and the byte at
                    // position 60 must equal 0x97.
                    paProfileAvailable =
                        (dataBytes[0] == mPA_BYTES_TO_WRITE[0]
                        && dataBytes[1] == mPA_BYTES_TO_WRITE[1]
                        && dataBytes[2] == mPA_BYTES_TO_WRITE[2]
                        && dataBytes[3] == mPA_BYTES_TO_WRITE[3]
                        && (dataBytes[56 + mPA_BYTES_TO_WRITE.Length] == 0x97));
                }      
            }

            return paProfileAvailable;
        }

        private byte[] GetByteArray(string data)
        {
            // Empty input has even length and yields a zero-length array.
            byte[] byteArray = new byte[0];
            if (data.Length % 2 == 0)
            {
                byteArray = new byte[data.Length/2];

                int startPosInString = 0;
                for (int i = 0; i < (data.Length/2); i++)
                {
                    // Converts one two-character pair per byte, in order; a non-hex pair makes
                    // Convert.ToByte throw a FormatException.
                    byteArray[i] = Convert.ToByte(data.Substring(startPosInString, 2), 16);

                    startPosInString += 2;
                }
            }
            else
            {
                string errorMessage =
                    "Invalid length in byteArray string. The length must be an even number in order to interpret it as a byte array.";
                throw new Exception(errorMessage);
            }

            return byteArray;
        }

        private bool IsDirectoryEntriesReadResponse(int slot, int index)
        {
            // Matches only the entry currently requested; an entry reply with any other index
            // falls through to the later tests.
            return slot == mDIRECTORY_SLOT && index == mCurrentDirectoryIndex;
        }

        private bool IsDirectoryHeaderReadResponse(int slot, int index)
        {
            // Index 0 on the directory slot is always the header.
            return slot == mDIRECTORY_SLOT && index == mDIRECTORY_START_INDEX;
        }

        private bool IsPaProfileAvailableReadResponse(int slot, int index)
        {
            // The same slot and index as the selector write, so the read-back is recognised by
            // this test.
            return slot == mPHYSICAL_BLOCK_SLOT && index == mINDEX_255;
        }

        private bool IsPhysicalBlockFirstParamReadResponse(int slot, int index)
        {
            // Both values stay -1 until the directory entries have been evaluated.
            return slot == mPhysicalBlockSlot && index == mFirstParamIndexInPhysicalBlock;
        }

        private bool IsDiagnosisReadResponse(int slot, int index)
        {
            // For example, a first parameter index of 16 puts the diagnosis read at index 29 of
            // the same slot.
            return (slot == mPhysicalBlockSlot)
                   && (index == (mFirstParamIndexInPhysicalBlock + mDIAGNOSIS_RELATIVE_INDEX));
        }

        /// <summary>
        /// Analyses the write response in order to check if an error occured
        /// </summary>
        /// <param name="response"></param>
        /// <param name="transactionResponseXmlDoc"></param>
        /// <param name="writeResponseNode"></param>
        private void OnTransactionWriteResponse(string response, clsXml transactionResponseXmlDoc, XmlNode writeResponseNode)
        {
            // Only the PA selector write is expected to produce a WriteResponse.
            if (writeResponseNode != null)
            {
                int slot = XmlUtil.GetAttributeValueAsInt32(writeResponseNode, mSLOT_ATTRIBUTE_NAME);
                int index = XmlUtil.GetAttributeValueAsInt32(writeResponseNode, mINDEX_ATTRIBUTE_NAME);

                // A write reply for any other slot or index ends the scan as an unsupported
                // profile.
                if ((slot == mPHYSICAL_BLOCK_SLOT) && (index == mINDEX_255))
                {
                    PaProfileAvailableReadRequest(writeResponseNode, response);
                }
                else
                {
                    string errorMsg =
                        string.Format(
                            "The device of DTM '{0}' seems to have no supported PA profile device. There is no diagnosis scan possible for PA profiles < 3.02",
                            mAssociatedProjectNode.Caption, mMINIMUM_PROFILE_NUMBER);
                    // The format argument mMINIMUM_PROFILE_NUMBER has no placeholder in the
                    // message, so it is not shown.
                    Log.Info(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, errorMsg, response, this); // Info instead of Error (was a fatal error before)
                    throw new ProfibusProfileNotSupportedException(errorMsg);
                }
            }
        }

        private void PaProfileAvailableReadRequest(XmlNode writeResponseNode, string response)
        {
            // The errorCode attribute of the WriteResponse decides whether the device accepted the
            // PA selector.
            string errorCode = XmlUtil.GetAttributeValue(writeResponseNode, mERROR_CODE_ATTRIBUTE_NAME);

            // A missing, empty or all-zero error code counts as success, and only then is the
            // selector read back from the same slot and index.
            if (!IsErrorOccurredOnPaProfileWriteRequest(errorCode))
            {
                // Uses the mCommunicationReference field, not a parameter, so that field must
                // already hold the connected reference.
                string readXml = CreateReadRequest(mPHYSICAL_BLOCK_SLOT, mINDEX_255, mCommunicationReference);

                // Run TransactionRequest
                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest +
                                string.Format(" (Trying to read PA device info from Physical Block (slot={0}, index={1} )", mPHYSICAL_BLOCK_SLOT, mINDEX_255),
                                invokeId, readXml, this);
                bool transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, readXml);

                if (!transactionRequestSucceeded && !IsCanceled)
                {
                    string errorMsg =
                        string.Format("Error on trying to read PA device info from Physical Block (slot={0}, index={1}) of DTM '{2}'. The according transaction request could not be started.",
                                      mPHYSICAL_BLOCK_SLOT, mINDEX_255, mAssociatedProjectNode.Caption);
                    Log.Error(mAssociatedProjectNode,
                              FDTCALL_TransactionRequest +
                              string.Format(" (Trying to read PA device info from Physical Block (slot={0}, index={1} )", mPHYSICAL_BLOCK_SLOT, mINDEX_255),
                              errorMsg, readXml, this);
                    throw new Exception(errorMsg);
                }
            }
            else
            {
                // An empty error code is shown as "N/A" in the message, although this branch is
                // reached only with a non-empty code.
                string errorMsg =
                    String.Format(
                        "Error (error code={0})on detecting PA device after trying to write PA Profile bytes '0800FDE8'. The device of DTM '{1}' seems to have no supported PA profile device. There is no diagnosis scan possible for PA profiles < 3.02.",
                        String.IsNullOrEmpty(errorCode) ? "N/A" : errorCode,
                        mAssociatedProjectNode.Caption);
                Log.Info(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, errorMsg, response, this); // Info instead of Error (was a fatal error before)
                throw new ProfibusProfileNotSupportedException(errorMsg);
            }
        }

        private bool IsErrorOccurredOnPaProfileWriteRequest(string errorCode)
        {
            // Any character other than '0' marks an error, so "0000" and null give false while
            // "00A1" gives true.
            bool isErrorOccurredOnPaBytesWriteRequest = false;

            if (!string.IsNullOrEmpty(errorCode))
            {
                char[] errorCodeChars = errorCode.ToCharArray();
                foreach (char currentChar in errorCodeChars)
                {
                    if (currentChar != '0')
                    {
                        isErrorOccurredOnPaBytesWriteRequest = true;
                        break;
                    }
                }
            }

            return isErrorOccurredOnPaBytesWriteRequest;
        }

        private void DiagnosisTransactionReadRequest(string response, XmlNode communicationDataNode)
        {
            bool transactionRequestSucceeded;

            // The byteArray of the first Physical Block parameter is the block object; its byte 12
            // holds the profile revision.
            string dataString = XmlUtil.GetAttributeValue(communicationDataNode, mBYTE_ARRAY_ATTRIBUTE_NAME);


            if ( !String.IsNullOrEmpty(dataString) ) {
				// GetProfileNumber wraps every failure, including odd-length hex or a block object
				// shorter than 13 bytes, in a new Exception that contains the data.
				int profileNumber = GetProfileNumber(dataString);
                // For example, a revision byte of 0x03 passes, while 0x02 ends the scan with
                // ProfibusProfileNotSupportedException.
                if (profileNumber >= mMINIMUM_PROFILE_NUMBER){
                    // Get Device-Diagnostics of the Physical Block (send read request)
                    string diagnosisReadXml = CreateReadRequest(mPhysicalBlockSlot, 
                                                mFirstParamIndexInPhysicalBlock+mDIAGNOSIS_RELATIVE_INDEX, 
                                                mCommunicationReference);
                    // Run TransactionRequest
                    mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                    string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                    Log.FdtRequest(mAssociatedProjectNode, FDTCALL_TransactionRequest + " (Trying to read Diagnosis from Physical Block)", 
                                    invokeId, diagnosisReadXml, this);
                    transactionRequestSucceeded = mParentChannel.TransactionRequest(mCurrentRequestId, diagnosisReadXml);

                    if(!transactionRequestSucceeded && !IsCanceled){
                        string errorMsg = 
                            string.Format("Error occured in OnTransactionResponse of DTM '{0}'. The according transaction request could not be started.", 
                                mAssociatedProjectNode.Caption);
                        Log.Error(mAssociatedProjectNode, 
							FDTCALL_TransactionRequest + " (Trying to read Diagnosis from Physical Block)", 
                            errorMsg, 
                            diagnosisReadXml, this);
                        throw new Exception(errorMsg);
                    }
                }else{
                    string errorMsg = 
                        string.Format("The profile number of the underlying profibus device is less than '{0}'. There is no diagnosis scan possible for such devices.", 
                            mMINIMUM_PROFILE_NUMBER);

                    Log.Info(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, errorMsg, response, this); // Info instead of Error (was a fatal error before)
                    throw new ProfibusProfileNotSupportedException(errorMsg);
                }          
            }else{
                // An empty byteArray means no block object arrived, which is reported as an
                // XmlException.
                string errorMsg =
                    string.Format("Block object data with profile number info could not be found in transaction response xml.");
                throw new XmlException(errorMsg);
            }
        }

        private void UpdateDiagnosisState(XmlNode communicationDataNode)
        {
            string binHexData = XmlUtil.GetAttributeValue(communicationDataNode, mBYTE_ARRAY_ATTRIBUTE_NAME);
            // The result is stored in the shared mDiagnosisState field, which is the scan's
            // output.
            mDiagnosisState = GetDiagnosisState(binHexData);
        }

        private void DisconnectRequest()
        {
            bool disconnectRequestSucceeded;

            // Build xml for DisconnectRequest
            string disconnectXml = CreateProtocolSpecificDisconnectRequest(mCommunicationReference);

            mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
            string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
            Log.FdtRequest(mAssociatedProjectNode, FDTCALL_DisconnectRequest, invokeId, disconnectXml, this);
            // Unlike the other steps, this one uses the channel's DisconnectRequest rather than
            // TransactionRequest.
            disconnectRequestSucceeded = mParentChannel.DisconnectRequest(mCurrentRequestId, disconnectXml);

            if(!disconnectRequestSucceeded && !IsCanceled){
                string errorMsg = 
                    string.Format("Error occured in OnTransactionResponse of DTM '{0}'. The according disconnect request could not be started.", 
                        mAssociatedProjectNode.Caption);
                Log.Error(mAssociatedProjectNode, FDTCALL_DisconnectRequest, errorMsg, disconnectXml, this);
                throw new Exception(errorMsg);
            }
        }
      
        /// <summary>
        /// Always returns a non-empty string, with a self-closing ReadRequest element inside the
        /// FDT root element.
        /// </summary>
        private string CreateReadRequest(int slot, int index, String communicationReference)
        {
            StringBuilder transactionRequest = new StringBuilder();
            transactionRequest.Append("<?xml version=\"1.0\"?>");
            transactionRequest.Append("<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            transactionRequest.Append(String.Format("<ReadRequest slot=\"{0}\" index=\"{1}\" communicationReference=\"{2}\"/>", slot, index, communicationReference)); 
            transactionRequest.Append("</FDT>");
            return transactionRequest.ToString();
        }

        #endregion Transaction handling

		#region Information-Parser for data from communication
   
		/// <summary>
		/// Interprets the first three bytes of the diagnosis value as bit fields and returns the
		/// most severe matching state; checks run from failure down to out-of-specification, and
		/// the first one that matches wins.
		/// </summary>
		private PACTwareEnumProjectNodeDiagnosisState GetDiagnosisState(string binHexData) {
			// Example 1: Response BIN Hex = 0, 0, E1, B0, A1, 2B, 80, 80, 80
			// Example 2: Response BIN Hex = 0, 80, 60, 80, 80, 80, 80, 80, 80
			// Example 3: Response BIN Hex = 90, 80, 80, 80, 80, a1, c0, 80, 80
			// Example 4: Response BIN Hex = b5, D0, E1, 20, 80, 80, 80, 80, 80
			
			// Returns the koresponding Diagnosis state (0 = OK)
			const int FW_PROB = 0x01, HW_PROB = 0x02, REF_PROB = 0x04, MECH_PROB = 0x08;
								
			PACTwareEnumProjectNodeDiagnosisState retValue = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;
			
			
			// The whole hex text is parsed as one 32-bit value, so shorter text gets leading zero
			// bytes; for example, "020100" becomes 0x00020100.
			byte[] responseBitField  = System.BitConverter.GetBytes(int.Parse(binHexData, System.Globalization.NumberStyles.HexNumber));
			
	       	// On a little-endian host, GetBytes puts the least significant byte first, so
	       	// reversing restores text order: "AABBCCDD" gives byteZero 0xAA, byteOne 0xBB and
	       	// byteTwo 0xCC, and the fourth byte is never examined.
	       	Array.Reverse(responseBitField);
			if (responseBitField.Length >= 3)
				{
				// For a value with fewer than eight hex digits, byteZero is a leading zero byte;
				// for example, "020100" yields bytes 00, 02 and 01.
				int byteZero =   responseBitField[0];
				int byteOne =    responseBitField[1];
				int byteTwo =    responseBitField[2];
	
				// OK
				if (((byteZero & 0xFF) == 0) &&
					((byteOne & FW_PROB) == 0) &&
					((byteOne & HW_PROB) == 0) &&
					((byteOne & REF_PROB) == 0) &&
					((byteOne & MECH_PROB) == 0) &&
					((byteOne & 0x10) == 0) &&
					((byteOne & 0x20) == 0) &&
					((byteOne & 0x80) == 0) &&
					((byteTwo & (FW_PROB | HW_PROB | REF_PROB | MECH_PROB)) == 0)){
					// Reached when byteZero is zero, byteOne has none of the bits 0x01 to 0x20 or
					// 0x80 set, and the low nibble of byteTwo is clear; bit 0x40 of byteOne and
					// the high nibble of byteTwo are not tested here.
					return PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_ACTIVE;
				} // FATAL ERROR
				else if (((byteZero & FW_PROB) > 0) ||
					((byteZero & HW_PROB) > 0) ||
					((byteZero & 0x10) > 0) ||
					((byteZero & 0x20) > 0) ||
					((byteZero & 0x40) > 0) ||
					((byteZero & 0x80) > 0) ||
					((byteOne & FW_PROB) > 0) ||
					((byteOne & HW_PROB) > 0) ||
					((byteTwo & FW_PROB) > 0)){
					// Any set bit in byteZero except 0x04 and 0x08, bit 0x01 or 0x02 in byteOne,
					// or bit 0x01 in byteTwo gives FAILURE; for example, "00020100" fails on
					// byteOne 0x02 even though byteTwo is also set.
					return PACTwareEnumProjectNodeDiagnosisState.FAILURE;
				} // CRITICAL ERROR 
				else if (((byteZero & REF_PROB) > 0) ||
					((byteZero & MECH_PROB) > 0) ||
					((byteOne & REF_PROB) > 0) ||
					((byteOne & 0x20) > 0) ||
					((byteOne & 0x80) > 0) ||
					((byteTwo & HW_PROB) > 0)){
					// Reached only when no failure bit is set; for example, byteZero 0x04 alone or
					// byteTwo 0x02 alone gives MAINTENANCE_REQUIRED.
					return PACTwareEnumProjectNodeDiagnosisState.MAINTENANCE_REQUIRED;
				} // MIDDLE_ERROR
				else if (((byteOne & MECH_PROB) > 0) ||
					((byteOne & 0x10) > 0) ||
					((byteTwo & REF_PROB) > 0)){
					// Bits 0x08 or 0x10 in byteOne, or bit 0x04 in byteTwo, with no more severe
					// bit set, give CHECK_FUNCTION.
					return PACTwareEnumProjectNodeDiagnosisState.CHECK_FUNCTION;
				} // WARNING
				else if (((byteTwo & MECH_PROB) > 0)){
					// Left as the last case, covering bit 0x08 of byteTwo when nothing more severe
					// is set.
					return PACTwareEnumProjectNodeDiagnosisState.OUT_OF_SPECIFICATION; 
				}
				
			}
			else{
				string errorMsg =
					String.Format("The received bin hex data of device '{0}' does not contain diagnosis state data.\nReceived diagnosis data = {1}.", 
						mAssociatedProjectNode.Caption, binHexData);  
				Log.Error(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, errorMsg, binHexData, this);
				throw new Exception(errorMsg);
			}	
			// Reached when only bits outside every checked mask are set (for example bit 0x40 of
			// byteOne with byteZero zero). The state then stays NOT_SUPPORTED.
			return retValue;
		}


        private int GetProfileNumber(string blockObjectData)
        {
            // Never returned as int.MinValue, because a block object without a revision byte
            // throws instead.
            int profileNumber = int.MinValue;

            try
            {
                // Odd-length text makes the final Substring throw; the catch below then wraps that
                // exception.
                byte[] blockObjectBytes = new byte[blockObjectData.Length / 2];

                for (int i = 0; i < blockObjectData.Length; i = i + 2)
                {
                    blockObjectBytes[i / 2] = byte.Parse(blockObjectData.Substring(i, 2), System.Globalization.NumberStyles.HexNumber);
                }

                // At least 13 bytes (26 hex characters) are needed, and the revision is read from
                // characters 24 and 25.
                if (blockObjectBytes.Length > mPROFILE_REV_NUMBER_MAIN_INDEX) //rev
                    profileNumber = blockObjectBytes[mPROFILE_REV_NUMBER_MAIN_INDEX];
                else
                {
                    string errorMsg = string.Format("Error occured while trying to read \"Profile Rev.\" parameter from Device '{0}'. PA Profile revision parameter is not included in \"Block object of the Physical Block\".\nReceived Block object data = {1}",
                                           mAssociatedProjectNode.Caption, blockObjectData);
                    Log.Error(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, errorMsg, blockObjectData, this);
                    throw new Exception(errorMsg);
                }

            }
            catch (Exception ex)
            {
                // Every exception from this method, including the one thrown just above, is
                // replaced by one whose message holds the raw block object and the original
                // exception text.
                string errorMessage = "Data from BLOCK_OBJECT = " + blockObjectData + "Details:" + Environment.NewLine + ex.ToString();
                throw new Exception(errorMessage);
            }
             
            return profileNumber;
		}
		#endregion

		#region IDtm

		public override object Clone(){
            // Returns a fresh instance with the same language; the scan state is not carried over.
            return new DiagnosisScanComponentProfibus(mMainLanguage);
		}
		#endregion
    }
}
