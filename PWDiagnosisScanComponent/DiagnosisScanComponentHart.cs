/*
 * Runs a HART diagnosis scan over a communication channel by filling in the protocol hooks of
 * DiagnosisScanComponentProtocolBase. OnConnectResponse sends a DataExchangeRequest for command 0
 * through mParentChannel. OnTransactionResponse reads the status attribute into mDiagnosisState
 * and then sends the DisconnectRequest. Each request gets a fresh GUID in mCurrentRequestId, and
 * the communication reference in mCommunicationReference ties the connect, transaction, disconnect
 * and abort XML together. Failures are thrown as exceptions for the caller of these hooks to
 * handle.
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
	/// Description of DiagnosisScanHart.
	/// </summary>
	public class DiagnosisScanComponentHart : DiagnosisScanComponentProtocolBase
	{
		public DiagnosisScanComponentHart()
		{
		}

        /// <summary>
        /// Passes the language to the base; Clone uses mMainLanguage to build a new instance.
        /// </summary>
        public DiagnosisScanComponentHart(clsLanguage mainLanguage)
            : base(mainLanguage)
        {
        }

        #region IPACTwareDescriptor Members

        /// <summary>
        /// Reports the HART object id constant as this component's descriptor id.
        /// </summary>
        public override string IPACTwareDescriptor_id
        {
            get { return GlobalConstants.HART_OBJECT_ID; }
        }

        #endregion

        #region Members specific to ProtocolDiagnosisScanBase

        /// <summary>
        /// Written as the commandNumber attribute of the DataExchangeRequest, so the transaction
        /// always asks for command 0.
        /// </summary>
        private const uint mHART_DIAGNOSIS_SCAN_COMMAND_NUMBER = 0;

        /// <summary>
        /// Gets the protocol id.
        /// </summary>
        protected override string ProtocolId
        {
            // Returns the HART protocol id constant from GlobalConstants.
            get { return GlobalConstants.HART_PROTOCOL_ID; }
        }

        #region Protocol specific request emitters
        /// <summary>
        /// Creates the protocol specific protocol abort.
        /// </summary>
        /// <returns></returns>
        protected override string CreateProtocolSpecificAbort(string communicationReference)
        {
            // The reference is optional. For example, "R1" gives <Abort
            // communicationReference="R1"/>, while null or empty gives a bare <Abort/>.
            StringBuilder builder = new StringBuilder();
            builder.Append("<?xml version=\"1.0\"?>");
            builder.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            builder.Append("<Abort");
            if (!string.IsNullOrEmpty(communicationReference))
            {
                builder.Append(" communicationReference=\"" + communicationReference + "\"/>");
            }
            else
            {
                builder.Append("/>");
            }
            builder.Append("</FDT>");

            return builder.ToString();
        }

        /// <summary>
        /// Creates the protocol specific connect request.
        /// </summary>
        /// <param name="fdtTag">The FDT tag.</param>
        /// <param name="slaveAddress">The short address of the device.</param>
        /// <returns></returns>
        protected override string CreateProtocolSpecificConnectRequest(string fdtTag, int slaveAddress)
        {
            // The tag and the short address are concatenated as given. For example, tag "T1" and
            // address 5 give <ConnectRequest fdt:tag="T1"><ShortAddress
            // shortAddress="5"/></ConnectRequest>.
            StringBuilder builder = new StringBuilder();
            builder.Append("<?xml version=\"1.0\"?>");
            builder.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            builder.Append("<ConnectRequest fdt:tag=\"" + fdtTag + "\">");
            builder.Append("<ShortAddress shortAddress=\"" + slaveAddress + "\"/>");
            builder.Append("</ConnectRequest>");
            builder.Append("</FDT>");
            return builder.ToString();
        }

        /// <summary>
        /// Creates the protocol specific diagnosis transaction request.
        /// </summary>
        /// <param name="communicationReference">The communication reference.</param>
        /// <returns></returns>
        private string CreateDiagnosisTransactionRequest(string communicationReference)
        {
            // Produces <DataExchangeRequest commandNumber="0" communicationReference="..."/>, with
            // the reference inserted as passed.
            StringBuilder builder = new StringBuilder();
            builder.Append("<?xml version=\"1.0\"?>");
            builder.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            builder.Append(@"<DataExchangeRequest commandNumber=""" + mHART_DIAGNOSIS_SCAN_COMMAND_NUMBER + @""" communicationReference=""" + communicationReference + @"""/>");
            builder.Append("</FDT>");

            return builder.ToString();
        }

        /// <summary>
        /// Creates the protocol specific DisconnectRequest.
        /// </summary>
        /// <param name="communicationReference">The communication reference.</param>
        /// <returns></returns>
        protected override string CreateProtocolSpecificDisconnectRequest(string communicationReference)
        {
            // Unlike the abort request, the reference attribute is always written here, even when
            // the reference is empty.
            StringBuilder builder = new StringBuilder();
            builder.Append("<?xml version=\"1.0\"?>");
            builder.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            builder.Append("<DisconnectRequest communicationReference=\"" + communicationReference + "\"/>");
            builder.Append("</FDT>");

            return builder.ToString();
        }
        #endregion

        #region Protocol specific response processing
        /// <summary>
        /// Takes out the communication reference of the connect response xml.
        /// </summary>
        /// <param name="connectResponseXml">The connect response XML.</param>
        /// <returns></returns>
        protected override string GetCommunicationReference(string connectResponseXml)
        {
            // The XPath and the attribute name both come from GlobalConstants, so the result
            // depends on how those constants match the connect response.
            string communicationReference = null;

            clsXml pactwareXmlDoc = new clsXml();
            pactwareXmlDoc.XmlStream = connectResponseXml;
            XmlNode communicationInfoNode = pactwareXmlDoc.SelectSingleNode(GlobalConstants.COMMUNICATION_REF_XPATH);
            communicationReference = XmlUtil.GetAttributeValue(communicationInfoNode, GlobalConstants.COMMUNICATION_REF_ATTRIBUTE_NAME);

            return communicationReference;
        }

        /// <summary>
        /// Reads the diagnosis data.
        /// </summary>
        /// <param name="diagnosisTransactionResponseXml">The diagnosis transaction response XML.</param>
        private void ReadDiagnosisData(string diagnosisTransactionResponseXml)
        {
            // Sets mDiagnosisState from the status attribute of the transaction response, or
            // throws XmlException when either the node or its value is missing.
            clsXml pactwareXmlDoc = new clsXml();
            pactwareXmlDoc.XmlStream = diagnosisTransactionResponseXml;
            XmlNode statusNode = pactwareXmlDoc.SelectSingleNode(GlobalConstants.HART_STATUS_XPATH);

            if (statusNode != null)
            {
                int statusValue = XmlUtil.GetAttributeValueAsInt32(statusNode, GlobalConstants.DEVICE_STATUS_ATTRIBUTE_NAME);

                // Int32.MinValue is what the code treats as the attribute being absent or
                // unreadable.
                if (statusValue != Int32.MinValue)
                {
                    this.mDiagnosisState = this.GetDiagnosisState(statusValue);                 
                }
                else
                {
                    string exMessage = string.Format("Value for diagnosis status not found in transaction response xml of DTM '{0}'.\n\nResponse xml:\n{1}",
                                                        this.mAssociatedProjectNode.Tagname, diagnosisTransactionResponseXml);
                    throw new XmlException(exMessage);
                }
            }
            else
            {
                    // A missing status node is reported with the full response XML so the failing
                    // answer can be read in the log.
                    string exMessage = string.Format("Node 'status' not found in transaction response xml of DTM '{0}'.\n\nResponse xml:\n{1}",
                                                        this.mAssociatedProjectNode.Tagname, diagnosisTransactionResponseXml);
                    throw new XmlException(exMessage);
            }
        }
        #endregion
        #endregion

        #region Members specific to IFdtCommunicationEvents
        /// <summary>
        /// Response after a successful ConnectRequest. The ConnectResponse contains a reference to the established communication.
        /// All further transaction related to the protocol must be performed within the protocol and the communication channel.
        /// </summary>
        /// <param name="response">Contains the communication reference and help parameters.</param>
        /// <param name="communicationReference">The communication reference.</param>
        protected override void OnConnectResponse(string response, string communicationReference)
        {
            // Start transaction request
            string transactionRequestXml = this.CreateDiagnosisTransactionRequest(this.mCommunicationReference);

            // Checks the built XML before sending it; an empty result leads to the error branch
            // below.
            if (!string.IsNullOrEmpty(transactionRequestXml))
            {
                // Replaces the connect request's id with a new uppercase GUID for the transaction.
                this.mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string requestIdentification = string.Format("Request invokeId = {0}", this.mCurrentRequestId);
                Log.FdtRequest(this.mAssociatedProjectNode, FDTCALL_TransactionRequest, requestIdentification, transactionRequestXml, this);
                bool ret = this.mParentChannel.TransactionRequest(this.mCurrentRequestId, transactionRequestXml);
                
                // A refused transaction throws only while not canceled; after a cancel the refusal
                // passes silently.
                if (ret == false && this.IsCanceled == false)
                {
                    string exMessage = string.Format("Error: TransactionRequest for DTM '{0}'could not be started.", this.mAssociatedProjectNode.Caption);
                    Log.Error(this.mAssociatedProjectNode, FDTCALL_TransactionRequest, exMessage, transactionRequestXml, this);
                    throw new Exception(exMessage);
                }
            }
            else
            {
                string exMessage =
                    string.Format("Error occured on creating transaction request xml in IFdtCommunicationEvents.OnConnectResponse of '{0}' of DTM '{1}'!",
                                    this.GetType().FullName, this.mAssociatedProjectNode.Caption);
                Log.Error(this.mAssociatedProjectNode, FDTCALL_OnConnectResponse, exMessage, GlobalConstants.MESSAGE_CheckResponseLog, this);
                throw new Exception(exMessage);
            }
        }

        /// <summary>
        /// Response to the TransactionRequest. Reads the diagnosis state out of the response
        /// and starts the disconnect request.
        /// </summary>
        /// <param name="response">Contains the transaction response.</param>
        protected override void OnTransactionResponse(string response)
        {
            // Runs first, so a malformed response throws before any disconnect is sent.
            ReadDiagnosisData(response);

            // Start disconnect request
            string disconnectRequestXml = this.CreateProtocolSpecificDisconnectRequest(mCommunicationReference);
            // The disconnect gets its own new id, replacing the transaction's id.
            this.mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
            string requestIdentification = string.Format("Request invokeId = {0}", this.mCurrentRequestId);
            Log.FdtRequest(this.mAssociatedProjectNode, FDTCALL_DisconnectRequest, requestIdentification, disconnectRequestXml, this);
            bool ret = this.mParentChannel.DisconnectRequest(this.mCurrentRequestId, disconnectRequestXml);

            // As with the transaction, a refused disconnect is an error only when the scan has not
            // been canceled.
            if (ret == false && this.IsCanceled == false)
            {
                string exMessage = string.Format("Error: DisconnectRequest for DTM '{0}'could not be started.", this.mAssociatedProjectNode.Caption);
                Log.Error(this.mAssociatedProjectNode, FDTCALL_DisconnectRequest, exMessage, disconnectRequestXml, this);
                throw new Exception(exMessage);
            }
        }
        #endregion

        #region Overridden methods, functions and properties

        /// <summary>
        /// Maps the HART status value to a diagnosis state, checking the bits in the order Failure,
        /// OutOfSpecification, CheckFunction. When none of the three bits is set, the result is
        /// DIAGNOSIS_ACTIVE.
        /// </summary>
        private PACTwareEnumProjectNodeDiagnosisState GetDiagnosisState(int statusValue)
        {
            // NOT_SUPPORTED cannot be returned, since one of the checks below always matches.
            PACTwareEnumProjectNodeDiagnosisState diagnosisState = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;

            // Only bits 0x01, 0x10 and 0x80 are evaluated; for example status 0x14 gives
            // CheckFunction, and 0x91 gives Failure, because bit 0x80 is tested first.
            if (((statusValue & (int)HartStatusBits.OutOfSpecification) == 0) && ((statusValue & (int)HartStatusBits.CheckFunction) == 0) && ((statusValue & (int)HartStatusBits.Failure) == 0))
            {
                return PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_ACTIVE;
            }

            if ((statusValue & (int)HartStatusBits.Failure) != 0)
            {
                return PACTwareEnumProjectNodeDiagnosisState.FAILURE;
            }

            // OutOfSpecification outranks CheckFunction, so a value with both bits set gives
            // OUT_OF_SPECIFICATION.
            if ((statusValue & (int)HartStatusBits.OutOfSpecification) != 0)
            {
                return PACTwareEnumProjectNodeDiagnosisState.OUT_OF_SPECIFICATION;
            }

            if ((statusValue & (int)HartStatusBits.CheckFunction) != 0)
            {
                return PACTwareEnumProjectNodeDiagnosisState.CHECK_FUNCTION;
            }

            return diagnosisState;
        }

        /// <summary>
        /// Creates an instrance of this type.
        /// </summary>
        /// <returns></returns>
        public override object Clone()
        {
            // Returns a new instance with only the language copied.
            return new DiagnosisScanComponentHart(mMainLanguage);
        }

        #endregion
    }
}
