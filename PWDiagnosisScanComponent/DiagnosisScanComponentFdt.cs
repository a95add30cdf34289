/*
 * Runs a diagnosis scan through a DTM's single-device data-access interface as two chained
 * asynchronous requests. UpdateDeviceDiagnosis sends an ItemListRequest. OnItemListResponse picks
 * the item whose semantic information is DeviceState in the PACTware domain and sends a
 * ReadRequest for it. OnReadResponse turns that item's number into a diagnosis state and time
 * stamp on the project node, then raises the update event. Each hop stores a fresh GUID in
 * mCurrentRequestId, and a response is processed only when its invoke id matches. Response
 * handling and Cancel run under the one mResponseProtection lock, so a cancel never interleaves
 * with a half-processed response.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Text;
using System.Xml;
using Jigfdt.Fdt100;
using PWID;
using PWUtil4;
using PWDiagnosisScanComponent.Logging;
using PWDiagnosisScanComponent.Util;

namespace PWDiagnosisScanComponent
{
	/// <summary>
	/// Description of DiagnosisScanFdt.
	/// </summary>
	public class DiagnosisScanComponentFdt : DiagnosisScanComponentBase, IDtmSingleDeviceDataAccessEvents
	{
		public DiagnosisScanComponentFdt()
		{
		}

        /// <summary>
        /// Keeps the language in the base; Clone passes mMainLanguage back into this constructor to
        /// build a fresh copy.
        /// </summary>
        public DiagnosisScanComponentFdt(clsLanguage mainLanguage)
            : base(mainLanguage)
        {
        }

        #region Fdt function calls
        /// <summary>
        /// These strings only label the Log entries, so each logged request or response names the
        /// FDT interface member it belongs to.
        /// </summary>
        private const string FDTCALL_OnItemListResponse = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnItemListResponse";
        private const string FDTCALL_OnReadResponse = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnReadResponse";
        private const string FDTCALL_OnWriteResponse = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnWriteResponse";
        private const string FDTCALL_OnDeviceItemListChanged = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged";
        private const string FDTCALL_ItemListRequest = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccess.ItemListRequest";
        private const string FDTCALL_ReadRequest = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccess.ReadRequest";
        private const string FDTCALL_WriteRequest = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccess.WriteRequest";
        private const string FDTCALL_CancelRequest = "Jigfdt.Fdt100.IDtmSingleDeviceDataAccess.CancelRequest";
        #endregion

        /// <summary>
        /// Holds a lock object to synchronize response processing
        /// </summary>
		private Protector mResponseProtection = new Protector();

        #region IDtmSingleDeviceDataAccessEvents Members

        /// <summary>
        /// IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged
        /// does nothing
        /// </summary>
        /// <param name="systemTag"></param>
		void IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged(string systemTag)
		{
		}

        /// <summary>
        /// IDtmSingleDeviceDataAccessEvents.OnItemListResponse
        /// </summary>
        /// <param name="invokeId"></param>
        /// <param name="response"></param>
		void IDtmSingleDeviceDataAccessEvents.OnItemListResponse( string invokeId, string response )
        {
            // Holds the same lock as OnReadResponse and Cancel; disposing the Protect at the end
            // of the using block releases it, even when the catch below has run.
            using (Protect pp = this.mResponseProtection.Protect)
            {
                string errorMessage;
                clsXml pactwareXmlDoc;
                XmlNode diagnosisDtmItemInfoNode;
                string requestXml;

                try
                {
                    // Once the scan is canceled, a late response is only logged; the request id
                    // and the diagnosis state are left untouched.
                    if (!this.IsCanceled)
                    {
                        Log.FdtResponse(this.mAssociatedProjectNode, FDTCALL_OnItemListResponse,
                                        "Response invokeId = " + invokeId, response, this);

                        // A response whose invoke id differs from the pending one, such as a stale
                        // answer from an earlier round, is logged as a warning and dropped without
                        // changing state.
                        if (invokeId != this.mCurrentRequestId)
                        {
                            errorMessage =
                                string.Format(
                                    "Error in IDtmSingleDeviceDataAccessEvents.OnItemListResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!",
                                    this.mAssociatedProjectNode.Caption, this.mCurrentRequestId);

                            GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_WARNING, errorMessage);
                            Log.Info(this.mAssociatedProjectNode, FDTCALL_OnItemListResponse, errorMessage, null, this);
                        }
                        else
                        {
                            // Clearing the id first means a second delivery of the same response
                            // no longer matches and falls into the mismatch branch above.
                            this.mCurrentRequestId = String.Empty;
                            pactwareXmlDoc = new clsXml();
                            pactwareXmlDoc.XmlStream = response;
                            bool semanticIdEqualsDeviceState = false;
                            bool applicationDomainEqualsPactware = false;
                            // Both flags start false and are only ever set to true by the search,
                            // so they report what it found.
                            diagnosisDtmItemInfoNode = this.GetDiagnosisDtmItemInfoNode(pactwareXmlDoc, ref semanticIdEqualsDeviceState, ref applicationDomainEqualsPactware);

                            // A read is started only when one item carries semanticId
                            // "DeviceState" in the application domain "PACTware"; any other item
                            // list ends in the NOT_SUPPORTED state via the catch below.
                            if (semanticIdEqualsDeviceState == true && applicationDomainEqualsPactware == true && diagnosisDtmItemInfoNode != null)
                            {
                                requestXml = null;
                                requestXml = this.CreateReadRequestXml(diagnosisDtmItemInfoNode);

                                if (requestXml != null)
                                {
                                    // The new uppercase GUID replaces the cleared id and is the
                                    // value OnReadResponse must see as its invokeId.
                                    this.mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                                    string requestIdentification = string.Format("Request invokeId = {0}", this.mCurrentRequestId);
                                    Log.FdtRequest(this.mAssociatedProjectNode, FDTCALL_ReadRequest, requestIdentification, requestXml, this);
                                    // The hard cast needs a node that implements
                                    // IPACTwareProjectNodeDiagnosisFdt; otherwise it throws
                                    // InvalidCastException, which the catch below handles like any
                                    // other failure.
                                    bool ret = ((IPACTwareProjectNodeDiagnosisFdt)this.mAssociatedProjectNode).ReadRequest(requestXml, this.mCurrentRequestId);

                                    // A false return counts as an error only while not canceled;
                                    // after a cancel the refusal is expected and nothing is
                                    // thrown.
                                    if (ret == false && this.IsCanceled == false)
                                    {
                                        this.CancelRequest(this.mCurrentRequestId); // Must be called because diagnosis state was already set to updating before a request was send.
                                        errorMessage = string.Format("Fdt diagnosis read request for DTM '{0}'could not be started.", this.mAssociatedProjectNode.Caption);
                                        Log.Error(this.mAssociatedProjectNode, FDTCALL_ReadRequest, errorMessage, requestXml, this);
                                        // Thrown into this method's own catch, so the failure ends
                                        // in the passive handling rather than leaving the event.
                                        throw new Exception(errorMessage);
                                    }
                                }
                                else
                                {
                                    errorMessage = string.Format("Error in IDtmSingleDeviceDataAccessEvents.OnItemListResponse. Could not create ItemSelectionListXml for DTM '{0}'!", this.mAssociatedProjectNode.Caption);
                                    Log.Error(this.mAssociatedProjectNode, FDTCALL_OnItemListResponse, errorMessage, GlobalConstants.MESSAGE_CheckResponseLog, this);
                                    throw new Exception(errorMessage);
                                }
                            }
                            else
                            {
                                // Covers three cases: no DtmItemInfoList, no DeviceState item, or
                                // a DeviceState item outside the PACTware domain. The full
                                // response is logged to show which one applied.
                                errorMessage =
                                    string.Format(
                                        "INFO: IDtmSingleDeviceDataAccessEvents.OnItemListResponse. DtmItemInfoNode or semanticId or applicationDomain info not found in response xml of DTM '{0}'.\nResponse xml:\n{1}",
                                        this.mAssociatedProjectNode.Caption, response);

                                Log.Info(this.mAssociatedProjectNode, FDTCALL_OnItemListResponse, errorMessage, GlobalConstants.MESSAGE_CheckResponseLog, this);
                                throw new Exception(errorMessage);
                            }
                        }
                    }
                    else
                    {
                        // Logs the late response together with the already-cancelled message so it
                        // can still be traced.
                        Log.Info(this.mAssociatedProjectNode, FDTCALL_OnItemListResponse, GlobalConstants.MESSAGE_CommunicationAlreadyCancelled, response, this);
                    }
                }
                catch (Exception ex)
                {
                    // Every failure in this handler, including the exceptions thrown above, ends
                    // in the log and the NOT_SUPPORTED state rather than reaching the DTM caller.
                    this.LogExceptionErrorAndSetDiagnosisStateToPassive(ex, response, FDTCALL_OnItemListResponse);
                }
            }
		}

        /// <summary>
        /// IDtmSingleDeviceDataAccessEvents.OnReadResponse
        /// </summary>
        /// <param name="invokeId"></param>
        /// <param name="response"></param>
		void IDtmSingleDeviceDataAccessEvents.OnReadResponse(string invokeId, string response)
		{			
            // Shares the lock with OnItemListResponse and Cancel, so reading and cancelling never
            // overlap.
            using (Protect pp = this.mResponseProtection.Protect)
            {
                try
                {
                    if (!this.IsCanceled)
                    {
                        string communicationErrorText = string.Empty;
                        string exMessage;
                        Log.FdtResponse(this.mAssociatedProjectNode, FDTCALL_OnReadResponse, "Response invokeId = " + invokeId,
                                        response, this);

                        // Same id check as for the item list: a read response for any other
                        // request id is logged and ignored.
                        if (invokeId != this.mCurrentRequestId)
                        {
                            exMessage =
                                string.Format(
                                    "Error in IDtmSingleDeviceDataAccessEvents.OnReadResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!",
                                    this.mAssociatedProjectNode.Caption, this.mCurrentRequestId);
                            GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_WARNING, exMessage);
                            Log.Info(this.mAssociatedProjectNode, FDTCALL_OnReadResponse, exMessage, null, this);
                        }
                        else
                        {
                            // Cleared before parsing, so the scan counts as finished even if the
                            // parsing below throws.
                            this.mCurrentRequestId = string.Empty;
                            clsXml pactwareXmlDoc = new clsXml();
                            pactwareXmlDoc.XmlStream = response;
                            // The x: prefix is resolved through the namespace manager of clsXml;
                            // only the first DtmItem in the list is evaluated.
                            XmlNode diagnosisDtmItemNode = pactwareXmlDoc.SelectSingleNode("x:FDT/x:DtmItemList/x:DtmItem");

                            if (diagnosisDtmItemNode != null)
                            {
                                IPACTwareProjectNodeDiagnosis diagnosisProjectNode =
                                    this.mAssociatedProjectNode as IPACTwareProjectNodeDiagnosis;

                                if (diagnosisProjectNode != null)
                                {
                                    // May throw for an unknown state number or for an error
                                    // without a communication error. When a communication error is
                                    // found, communicationErrorText is filled and NOT_SUPPORTED is
                                    // assigned instead.
                                    diagnosisProjectNode.State = this.GetDiagnosisState(
                                        diagnosisDtmItemNode, pactwareXmlDoc.NamespaceManager, ref communicationErrorText);

                                    // A missing TimeStamp node throws here, after the state has
                                    // been assigned but before the update event is raised.
                                    DateTime timeStamp = this.GetUpdateTimeStamp(diagnosisDtmItemNode, pactwareXmlDoc.NamespaceManager);
                                    diagnosisProjectNode.TimeStamp = timeStamp;

                                    // The event carries the node together with the state and time
                                    // stamp just stored on it, so listeners read the same values
                                    // the node holds.
                                    this.RaiseEventOnUpdateDeviceDiagnosisState(this,
                                        new OnDiagnosisUpdateEventArgs(diagnosisProjectNode, true, diagnosisProjectNode.State,
                                                                        diagnosisProjectNode.TimeStamp));
                                }
                                else
                                {
                                    exMessage =
                                        string.Format(
                                            "Fatal error while trying to cast ProjectNode to IPACTwareProjectNodeDiagnosis in IDtmSingleDeviceDataAccessEvents.OnReadResponse of DTM '{0}'.",
                                            this.mAssociatedProjectNode.Caption);
                                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_WARNING, exMessage);
                                    Log.Error(this.mAssociatedProjectNode, FDTCALL_OnReadResponse, exMessage, response, this);
                                    throw new Exception(exMessage);
                                }
                            }
                            else
                            {
                                exMessage =
                                    string.Format(
                                        "Node 'DtmItem' not found in response xml of IDtmSingleDeviceDataAccessEvents.OnReadResponse of DTM '{0}'.\n\n" +
                                        " ReadResponse Xml:\n\n{1}", this.mAssociatedProjectNode.Caption,
                                        response);

                                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_WARNING, exMessage);
                                Log.Error(this.mAssociatedProjectNode, FDTCALL_OnReadResponse, exMessage, response, this);
                                throw new Exception(exMessage);
                            }
                        }

                        // A communication error yields the NOT_SUPPORTED state plus this passive
                        // handling instead of an exception, after the update event has already
                        // been raised.
                        if (!string.IsNullOrEmpty(communicationErrorText))
                        {
                            this.LogExceptionErrorAndSetDiagnosisStateToPassive(null, communicationErrorText, FDTCALL_OnReadResponse);
                        }
                    }
                    else
                    {
                        Log.Info(this.mAssociatedProjectNode, FDTCALL_OnReadResponse, GlobalConstants.MESSAGE_CommunicationAlreadyCancelled, response, this);
                    }
                }
                catch (Exception ex)
                {
                    // Any exception from parsing, casting or the helpers ends here. The raw
                    // response is handed on so it appears in the log.
                    this.LogExceptionErrorAndSetDiagnosisStateToPassive(ex, response, FDTCALL_OnReadResponse);
                }
            }
		}

        /// <summary>
        /// IDtmSingleDeviceDataAccessEvents.OnWriteResponse
        /// </summary>
        /// <param name="invokeId"></param>
        /// <param name="response"></param>
		void IDtmSingleDeviceDataAccessEvents.OnWriteResponse(string invokeId, string response)
		{
			//do nothing
		}

		#endregion IDtmSingleDeviceDataAccessEvents Members

        /// <summary>
        /// Creates the read request xml which is needed to read the diagnosis state
        /// </summary>
        /// <param name="diagnosisDtmItemInfoNode">The diagnosis DTM item info node.</param>
        /// <returns></returns>
		private string CreateReadRequestXml(XmlNode diagnosisDtmItemInfoNode)
		{
            // Builds a one-item selection list around the id of the chosen item; for example, id
            // "D1" yields <DtmItemSelection fdt:id="D1"/> inside DtmItemSelectionList.
            string requestXml = null;
            string idOfDiagnosisDtmItemSelection = XmlUtil.GetAttributeValue(diagnosisDtmItemInfoNode, "fdt:id");
            StringBuilder builder = new StringBuilder();

            builder.Append("<?xml version=\"1.0\"?>");
            // The default namespace is the item-list schema, and the fdt prefix is bound to the
            // data-types schema, matching the fdt:id attribute written below.
            builder.Append("<FDT xmlns=\"x-schema:DTMItemListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            builder.Append("<DtmItemSelectionList>");
            builder.Append(string.Format("<DtmItemSelection fdt:id=\"{0}\"/>", idOfDiagnosisDtmItemSelection));
            builder.Append("</DtmItemSelectionList>");
            builder.Append("</FDT>");
            requestXml = builder.ToString();

            return requestXml;
		}

        /// <summary>
        /// Gets the diagnosis DTM item info node.
        /// </summary>
        /// <param name="pactwareXmlDoc">The pactware XML doc.</param>
        /// <param name="semanticIdEqualsDeviceState">if set to <c>true</c> [semantic id equals device state].</param>
        /// <param name="applicationDomainEqualsPactware">if set to <c>true</c> [application domain equals pactware].</param>
        /// <returns></returns>
        private XmlNode GetDiagnosisDtmItemInfoNode(clsXml pactwareXmlDoc, ref bool semanticIdEqualsDeviceState, ref bool applicationDomainEqualsPactware)
        {
            // Returns the first DtmItemInfo child whose SemanticInformation has semanticId
            // DeviceState and applicationDomain PACTware. For example, items A(DeviceState, Other)
            // then B(DeviceState, PACTware) set both flags and return B. With only A present, the
            // first flag is true, the second stays false, and null is returned.
            XmlNode diagnosisDtmItemInfoNode = null;
            XmlNode dtmItemInfoNodeList = pactwareXmlDoc.SelectSingleNode("x:FDT/x:DtmItemInfoList");

            if (dtmItemInfoNodeList != null)
            {
                // Every child of DtmItemInfoList is scanned in document order until the break
                // below.
                XmlNodeList dtmItemInfoNodes = dtmItemInfoNodeList.ChildNodes;

                foreach (XmlNode dtmItemInfoNode in dtmItemInfoNodes)
                {
                    XmlNode semanticInfoNode = dtmItemInfoNode.SelectSingleNode("fdt:SemanticInformation", pactwareXmlDoc.NamespaceManager);
                    string semanticId = XmlUtil.GetAttributeValue(semanticInfoNode, "semanticId");

                    if (semanticId != null && semanticId == "DeviceState")
                    {
                        semanticIdEqualsDeviceState = true;
                        string applicationDomain = XmlUtil.GetAttributeValue(semanticInfoNode, "applicationDomain");

                        if (applicationDomain != null && applicationDomain == "PACTware")
                        {
                            applicationDomainEqualsPactware = true;
                            diagnosisDtmItemInfoNode = dtmItemInfoNode;
                            // Stops at the first full match, so later DeviceState items in the
                            // PACTware domain are ignored.
                            break;
                        }
                    }
                }
            }
            else
            {
                // With no item-info list at all, both flags are reset to false, and the caller
                // then takes its not-found branch.
                semanticIdEqualsDeviceState = false;
                applicationDomainEqualsPactware = false;
            }

            return diagnosisDtmItemInfoNode;
        }


        /// <summary>
        /// Gets the diagnosis state from the DtmItem node.
        /// </summary>
        /// <param name="dtmItemNode">The item node.</param>
        /// <param name="namespaceManager">The namespace manager.</param>
        /// <param name="communicationErrorText">The communication error text.</param>
        /// <returns></returns>
        private PACTwareEnumProjectNodeDiagnosisState GetDiagnosisState(XmlNode dtmItemNode, XmlNamespaceManager namespaceManager, ref string communicationErrorText)
        {
            // Starts as NOT_SUPPORTED; this is also what comes back on the communication-error
            // path.
            PACTwareEnumProjectNodeDiagnosisState diagnosisState = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;
            XmlNode numberDataNode = dtmItemNode.SelectSingleNode("fdt:Variant/fdt:NumberData", namespaceManager);

            if (numberDataNode != null) //Number Data Node was transmitted -> That means that the value was read successfully.
            {
                // The number attribute is converted with Convert.ToInt32, so non-numeric text
                // throws FormatException and ends in the caller's catch.
                int numberDataValue = Convert.ToInt32(XmlUtil.GetAttributeValue(numberDataNode, "number"));

                // Only the listed numbers are accepted and cast straight to the enum. For example,
                // 4 becomes the state with value 4, while 2 or 5 fall to default and throw.
                switch (numberDataValue)
                {
                    // The transmitted device state values are the same as the diagnosis state values.
                    case 0:
                    case 1:
                    case 3:
                    case 4:
                    case 7:
                    case 254:
                    case 255:
                        diagnosisState =
                            (PACTwareEnumProjectNodeDiagnosisState)numberDataValue;
                        break;
                    default:
                        string exMessage = string.Format(
                            "Response error in diagnosis read response of DTM '{0}': Received diagnosis state '{1}'is not valid!",
                            this.mAssociatedProjectNode.Caption, numberDataValue.ToString());
                        // Propagates through OnReadResponse into its catch, which logs the message
                        // and applies the passive handling.
                        throw new Exception(exMessage);
                }
            }
            else //No number data node found in response xml. That means that an error has occured while reading data.
            {
                string exMessage =
                    string.Format("Error in response xml of OnReadResponse of DTM '{0}'.",
                        this.mAssociatedProjectNode.Caption);
                // A missing NumberData is explained only by an ItemError child of the same
                // DtmItem.
                XmlNode itemErrorNode = dtmItemNode.SelectSingleNode("x:ItemError", namespaceManager);

                if (itemErrorNode != null)
                {
                    XmlNode communicationErrorNode = itemErrorNode.SelectSingleNode("fdt:CommunicationError", namespaceManager);

                    if (communicationErrorNode != null)
                    {
                        // The result reads like "Error in response xml of OnReadResponse of DTM
                        // 'X'. Communication error occurred: " followed by the attribute value.
                        communicationErrorText = exMessage + " Communication error occurred: " +
                            XmlUtil.GetAttributeValue(communicationErrorNode, "communicationError");
                    }
                }

                diagnosisState =
                    PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;

                // With no ItemError, or an ItemError without CommunicationError, this is a hard
                // error that throws. With a communication error, NOT_SUPPORTED is returned and the
                // caller handles it passively.
                if (string.IsNullOrEmpty(communicationErrorText))
                {
                    throw new Exception(exMessage);
                }
            }

            return diagnosisState;
        }


        /// <summary>
        /// Gets the update time stamp.
        /// </summary>
        /// <param name="dtmItemNode">The item node.</param>
        /// <param name="xmlNamespaceManager">The XML namespace manager.</param>
        /// <returns></returns>
        private DateTime GetUpdateTimeStamp(XmlNode dtmItemNode, XmlNamespaceManager xmlNamespaceManager)
        {
            // MinValue is never returned: the method either parses the node or throws.
            DateTime timeStamp = DateTime.MinValue;
            XmlNode timeStampNode = dtmItemNode.SelectSingleNode("x:TimeStamp", xmlNamespaceManager);

            if (timeStampNode != null)
            {
                string timeStampString = XmlUtil.GetAttributeValue(timeStampNode, "fdt:time");
                // Parsed with the current culture's DateTimeFormatInfo, so the accepted layouts
                // depend on the machine's culture; unparsable text throws FormatException into
                // OnReadResponse's catch.
                timeStamp = DateTime.Parse(timeStampString, DateTimeFormatInfo.CurrentInfo);
            }
            else
            { 
                string exMessage = string.Format("Node 'TimeStamp' not found in OnReadResponse xml of '{0}' of DTM '{1}'",
                                                    this.GetType().FullName ,this.mAssociatedProjectNode.Caption);
                throw new Exception(exMessage);
            }

            return timeStamp;
        }

        /// <summary>
        /// Init
        /// </summary>
        /// <param name="node"></param>
        /// <param name="pwbo"></param>
        /// <returns></returns>
		public override bool Initialize(IPACTwareProjectNode node, IPACTwareKernel pwbo)
		{
			// Registers this instance as a callback observer of the project node only after base
			// initialization succeeds. Any exception is logged and reported as false.
			bool success = false;

			try
			{
				success = base.Initialize(node, pwbo);

				if (success)
				{
					this.mAssociatedProjectNode.AddObjectCallbackObserver(this);
				}
			}
			catch (Exception ex)
			{
				// Builds the message from the node's caption, so this handler needs
				// mAssociatedProjectNode to be set already.
				string exMessage = string.Format("Error while initializing diagnosis fdt scan component of DTM '{0}'.", this.mAssociatedProjectNode.Caption);
				GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, exMessage + Environment.NewLine + ex.ToString());
                success = false;
            }

			return success;
		}
		
		/// <summary>
		/// Sends a FDT itemListRequest to the DTM of the Device and forces the Device to perform a diagnosis.
		/// </summary>
		/// <returns></returns>
		public override bool UpdateDeviceDiagnosis()
		{
            // Starts a new scan round. Resetting IsCanceled lets the responses to this round be
            // processed instead of being logged as late.
            bool success = false;
            this.IsCanceled = false;
            // With as, a node that is not an FDT diagnosis node gives null, and the call below
            // then throws NullReferenceException into the catch.
            IPACTwareProjectNodeDiagnosisFdt fdtDiagnosisProjectNode = this.mAssociatedProjectNode as IPACTwareProjectNodeDiagnosisFdt;

			try
			{
                Log.Info(this.mAssociatedProjectNode, null, "Trying to start update device diagnosis", null, this, new StackTrace(false));

                // This id is the only value OnItemListResponse will accept as its invokeId.
                this.mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                string requestIdentification = string.Format("Request invokeId = {0}", this.mCurrentRequestId);
                Log.FdtRequest(this.mAssociatedProjectNode, FDTCALL_ItemListRequest, requestIdentification, null, this);
                success = fdtDiagnosisProjectNode.ItemListRequest(this.mCurrentRequestId);

                // A refused request is logged and reported through the false return value, without
                // cancelling; while canceled it is not logged.
                if (success == false && this.IsCanceled == false)
                {
                    string exMessage = "Could not start ItemListRequest!";
                    string exDetails = "An exception in modFdtCall->ItemListRequest could be a reason for this. Please check PACTware error monitor.";
                    Log.Error(this.mAssociatedProjectNode, FDTCALL_ItemListRequest, exMessage, exDetails, this);
                }
			}
			catch (Exception ex)
			{
                // Cancels the round and releases the pending id with the node before logging, so
                // later responses are dropped.
                this.Cancel();
				string exMessage = string.Format("Error occured while trying to start ItemListRequest in '{0}' of DTM '{1}'", this.GetType().FullName, this.mAssociatedProjectNode.Caption);
				exMessage += Environment.NewLine + ex.ToString();
				GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, exMessage);
                success = false;
			}		

			return success;
		}

		/// <summary>
		/// Clones this object.
		/// </summary>
		/// <returns></returns>
		public override object Clone()
		{
			// Returns a fresh instance with the same language; no project node is copied.
			return new DiagnosisScanComponentFdt(mMainLanguage);
		}

		/// <summary>
		/// Cancels this instance.
		/// </summary>
		/// <returns></returns>
		public override bool Cancel()
		{		
            // Takes the response lock, so a cancel waits until any response currently being
            // processed has finished.
            using (Protect pp = this.mResponseProtection.Protect)
            {			
                modDebug.TraceIn();

                try
                {
                    // Only the first call after a round starts does any work; repeated calls just
                    // trace in and out.
                    if (this.IsCanceled == false)
                    {
                        base.Cancel();
                        
                        // Captured for the log message because CancelRequest sets
                        // mCurrentRequestId to null.
                        string requestId = this.mCurrentRequestId;
                        this.CancelRequest(this.mCurrentRequestId);                        
                        string logMessage = string.Format("Finished/Canceled latest request with invokeId = {0}", requestId);
                        Log.Info(this.mAssociatedProjectNode, null, logMessage, null, this, new StackTrace(false));
                    }
                }
                catch (Exception ex)
                {
                    GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, "Error in DiagnosisScanComponentFdt.Cancel():" + Environment.NewLine + ex.ToString());
                    Log.Exception(this.mAssociatedProjectNode, FDTCALL_CancelRequest, null, null, ex, this);
                }

                modDebug.TraceOut();

                // Returns true even when cancelling threw; the exception is only logged.
                return true;
            }
		}

        /// <summary>
        /// Cancels a running fdt request.
        /// </summary>
        /// <param name="requestId"></param>
        /// <returns></returns>
        private bool CancelRequest(string requestId)
        {
            // Asks the node to cancel only when a request id is pending. For example, a null or
            // empty id returns false without any call to the node.
            bool retVal = false;

            if (requestId != null && requestId != "")
            {
                retVal = ((IPACTwareProjectNodeDiagnosisFdt)this.mAssociatedProjectNode).CancelRequest(requestId);
            }

            // Always nulls the id, so every later response fails the invoke-id comparison and is
            // ignored.
            this.mCurrentRequestId = null;
            return retVal;
        }

        #region IPACTwareDescriptor Members

        /// <summary>
        /// Reports the FDT object id constant as this component's descriptor id.
        /// </summary>
        public override string IPACTwareDescriptor_id
        {
            get { return GlobalConstants.FDT_OBJECT_ID; }
        }

        #endregion
    }
}
