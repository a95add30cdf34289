/*
 * Runs one device diagnosis update over an FDT communication channel and records the outcome on
 * the associated project node. UpdateDeviceDiagnosis walks up the project tree to a communication
 * DTM. It picks the channel whose path matches the device's parent channel node, reads the slave
 * address and tag from the device's FDT parameters, and sends a protocol-specific connect request
 * with this object as the callback sink and a fresh invoke id. The channel answers through the
 * IFdtCommunicationEvents callbacks. These ignore answers while cancelled or with a foreign invoke
 * id, and otherwise pass connect and transaction responses to subclass hooks. A matching
 * disconnect response writes mDiagnosisState and a timestamp to the project node and raises the
 * update event, while Cancel sends an abort built from the reference that the connect response
 * supplied.
 */
using System;
using Jigfdt.Fdt100;
using PWID;
using PWUtil4;
using System.Xml;
using System.Xml.XPath;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// Subclasses supply the protocol id, build each request and parse the connect reply. This
    /// class handles channel discovery, invoke id matching, cancellation gating and the exception
    /// handling inside the callbacks.
    /// </summary>
    public abstract class DiagnosisScanComponentProtocolBase : DiagnosisScanComponentBase,IFdtCommunicationEvents
    {
        #region Constants
      
        /// <summary>
        /// Call names passed to Logging.Log as the call argument, so each log entry names the FDT
        /// interface method that a request or response belongs to; this one labels the parameter
        /// read that comes before each connect.
        /// </summary>
        protected const string FDTCALL_GetParameters = "Jigfdt.Fdt100.IDtmParameter.GetParameters";
     	// Connect
        protected const string FDTCALL_ConnectRequest = "Jigfdt.Fdt100.IFdtCommunication.ConnectRequest";
        protected const string FDTCALL_OnConnectResponse = "Jigfdt.Fdt100.IFdtCommunicationEvents.OnConnectResponse";
        // Disconnect
        protected const string FDTCALL_DisconnectRequest = "Jigfdt.Fdt100.IFdtCommunication.DisconnectRequest";
        protected const string FDTCALL_OnDisconnectResponse = "Jigfdt.Fdt100.IFdtCommunicationEvents.OnDisconnectResponse";
        // TransactionRequest
        protected const string FDTCALL_TransactionRequest = "Jigfdt.Fdt100.IFdtCommunication.TransactionRequest";
        protected const string FDTCALL_OnTransactionResponse = "Jigfdt.Fdt100.IFdtCommunicationEvents.OnTransactionResponse";
        // Abort
        protected const string FDTCALL_Abort = "Jigfdt.Fdt100.IFdtCommunication.Abort";
        protected const string FDTCALL_OnAbort = "Jigfdt.Fdt100.IFdtCommunicationEvents.OnAbort";
        #endregion

        #region Members

        /// <summary>
        /// Set by UpdateDeviceDiagnosis and reused by Cancel for the abort. It is null until an
        /// update has located a channel, and it is overwritten with null when the device node's
        /// parent collection is null or empty.
        /// </summary>
        protected IFdtCommunication mParentChannel;
        /// <summary>
        /// Read from the FDT parameters on each update; a null value stops the update before any
        /// connect request is built, while an empty string passes.
        /// </summary>
        protected string mFdtTag;
        /// <summary>
        /// Taken from the last accepted connect response through GetCommunicationReference. Cancel
        /// builds its abort from it, so a cancel issued before any connect response passes whatever
        /// value is left, initially null.
        /// </summary>
        protected string mCommunicationReference;
        /// <summary>
        /// The state stays NOT_SUPPORTED until the protocol handler sets it. It is stored only when a
        /// disconnect response arrives.
        /// </summary>
        protected PACTwareEnumProjectNodeDiagnosisState mDiagnosisState = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;
        /// <summary>
        /// Replaced by GetSlaveAddress on every update; int.MinValue, not this -1, is the value
        /// that marks a missing address.
        /// </summary>
        protected int mSlaveAddress = -1;
        #endregion

        #region Properties

        /// <summary>
        /// Passed to ConnectRequest as the protocol argument, telling the channel which protocol
        /// the connect request XML follows.
        /// </summary>
        protected abstract string ProtocolId
        {
            get;
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Create diagnosis scan component.
        /// </summary>
        public DiagnosisScanComponentProtocolBase()
            : base()
        {
        }

        /// <summary>
        /// Create diagnosis scan component.
        /// </summary>
        /// <param name="mainLanguage">The actual language of the component.</param>
        public DiagnosisScanComponentProtocolBase(clsLanguage mainLanguage)
            : base(mainLanguage)
        {

        }

        #endregion

        /// <summary>
        /// This methode will be called when the user cancelled the diagnosis update.
        /// </summary>
        /// <returns>True if the process is cancelled, else false.</returns>
        public override bool Cancel()
        {
            // Cancel returns true in every path: when already cancelled, after the abort is sent,
            // and after an exception from the abort has been logged.
            modDebug.TraceIn();
            try
            {
                // While IsCanceled is already true nothing is sent, so a repeated cancel does not
                // reach the channel again.
                if (!IsCanceled)
                {
                    // The base cancel runs before the abort request is built. The abort goes to
                    // mParentChannel, so when no update has found a channel yet, the call throws
                    // and the catch below logs it.
                    base.Cancel();
                    // Prepare abort request to communication channel.
                    string request = CreateProtocolSpecificAbort(mCommunicationReference);
                    // Call abort-request on communication channel.
                    mParentChannel.Abort(request);                   
                    // The log entry records the reference that the abort was built from, together
                    // with the request XML.
                    string logger_message = string.Format("Communication has been finished/canceled. Finished/Canceled communication reference = {0}.", mCommunicationReference);
                    Logging.Log.Info(mAssociatedProjectNode, FDTCALL_Abort, logger_message, request, this, new System.Diagnostics.StackTrace(false));
                }
            }
            catch (Exception ex)
            {
                // Add exception log protocol.
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, ex.ToString());
                // Errors go both to the PWLog3 protocol and to Logging under the abort call name,
                // and they are not rethrown to the caller.
                Logging.Log.Exception(mAssociatedProjectNode, FDTCALL_Abort, null, null, ex,this);
            }

            modDebug.TraceOut();
            return true;
        }

        /// <summary>
        /// This method is called to start the diagnosis update of the given DTM.
        /// </summary>
        /// <returns>Returns true if the update was started (independing if it was successfull), else false.</returns>
        public override bool UpdateDeviceDiagnosis()
        {
            // result stays false unless ConnectRequest accepts the request; every failure before
            // that throws into the catch, which logs it and returns false.
            modDebug.TraceIn();
            bool result = false;
            IDtmParameter paramInterface = null;
            try
            {
                Logging.Log.Info(mAssociatedProjectNode, null, "Trying to start update device diagnosis", null, this, new System.Diagnostics.StackTrace(false));

                // The device node's parents are the start of the upward search; a null or empty
                // collection gives a null channel and leads to the exception in the last else
                // branch.
                mParentChannel = GetParentChannel(mAssociatedProjectNode.Parents);
                if (mParentChannel != null)
                {
                    string parameters = null;
                    // The device's own DTM object must implement IDtmParameter; the object pointer
                    // taken here is released after the try block on both the success and the
                    // failure path.
                    paramInterface = mAssociatedProjectNode.GetObjectPointer() as IDtmParameter;
                    if (paramInterface != null)
                    {
                        // Parameters are requested in the FDT format; a null or empty document
                        // counts as a failure.
                        Logging.Log.FdtRequest(mAssociatedProjectNode, FDTCALL_GetParameters, null, "Called IDtmParameter.GetParameters(\"FDT\")",this);
                        // Get parameters and check tag.
                        parameters = paramInterface.GetParameters("FDT");
                        if (string.IsNullOrEmpty(parameters))
                        {
                            string logger_message = string.Format("Error: IDtmParameter.GetParameters(\"FDT\") has returned an empty document!");
                            throw new Exception(logger_message);
                        }

                        // The returned parameter XML is logged before parsing, so a failed read of
                        // address or tag can be traced to its input.
                        Logging.Log.FdtResponse(mAssociatedProjectNode, FDTCALL_GetParameters, null, parameters, this);

                        // Both values come from the same parameter XML. The address has a fallback
                        // XPath, and either missing value produces the error below with the whole
                        // XML in its message.
                        mSlaveAddress = GetSlaveAddress(parameters);
                        mFdtTag = GetFdtTag(parameters);

                        // int.MinValue and null are the not-found results of the two readers, so
                        // an address of 0 or any other integer passes this check.
                        if ((mSlaveAddress != (int.MinValue)) && (mFdtTag != null))
                        {
                            // Create Connect-Request.
                            string request = CreateProtocolSpecificConnectRequest(mFdtTag, mSlaveAddress);
                            // A null or empty request from the subclass ends the update before any
                            // invoke id is created.
                            if (!string.IsNullOrEmpty(request))
                            {
                                // Create a new instance id
                                mCurrentRequestId = Guid.NewGuid().ToString().ToUpper();
                                // The new id is stored before ConnectRequest, so that the connect
                                // response can be matched against mCurrentRequestId whenever it is
                                // delivered. Clearing IsCanceled reopens the callbacks, which drop
                                // every response while the flag is true.
                                IsCanceled = false;
                                string invokeId = String.Format("Request invokeId = {0}", mCurrentRequestId);
                                // Send ConnectRequest to intermediate DTM.
                                Logging.Log.FdtRequest(mAssociatedProjectNode, FDTCALL_ConnectRequest,  invokeId, request, this);
                                // This object is passed as the IFdtCommunicationEvents sink, so
                                // the answer comes back through the explicit interface methods
                                // further down. A false result counts as an error only when no
                                // cancel happened meanwhile; otherwise false is returned without
                                // logging.
                                result = mParentChannel.ConnectRequest(this, mCurrentRequestId, this.ProtocolId, request);
                                if ((result != true) && (!IsCanceled))
                                {
                                    string logger_message = string.Format("Error: ConnectRequest for DTM '{0}'could not be started.", mAssociatedProjectNode.Caption);
                                    throw new Exception(logger_message);
                                }
                            }
                            else
                            {
                                string logger_message = string.Format("Error occured in '{0}' when trying to create connect request xml.", mAssociatedProjectNode.Caption);
                                throw new Exception(logger_message);
                            }

                        }
                        else
                        {
                            string logger_message = string.Format("Error occured in '{0}' when trying to read slaveAddress and/or fdt:tag from device parameters xml:\n{1}"
                                , mAssociatedProjectNode.Caption, parameters);
                            throw new Exception(logger_message);
                        }

                    }
                    else
                    {
                        string logger_message = string.Format("Error while trying to cast '{0}' as IDtmParameter.", mAssociatedProjectNode.Caption);
                        throw new NullReferenceException(logger_message);
                    }

                }
                else
                {
                    string logger_message = string.Format("Error occured while trying to get parent channel of DTM '{0}'", mAssociatedProjectNode.Caption);
                    throw new Exception(logger_message);
                }
            }
            catch (Exception ex)
            {
                // The node may be null here, so its caption is read only when it is present, and
                // 'N/A' is used otherwise.
                string nodeName = "N/A";
                if (mAssociatedProjectNode != null)
                    nodeName = mAssociatedProjectNode.Caption;
                string errorMessage = String.Format("Error on trying to start diagnosis update for '{0}'.", nodeName);
                GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_ERROR, errorMessage + Environment.NewLine + ex.ToString());
                result = false;
            }
            // Releases the pointer taken for the IDtmParameter cast.
            mAssociatedProjectNode.ReleaseObjectPointer();

            modDebug.TraceOut();
            return result;
        }
        /// <summary>
        /// Find DaChannel-Interface of CommDTM
        /// </summary>
        /// <param name="projectNodeCollection">ProjectNodes beneath current DTM (Sensor)</param>
        /// <returns>Channel-Interface</returns>
        private IFdtCommunication GetParentChannel(IPACTwareProjectNodeCollection projectNodeCollection)
        {
            IFdtCommunication communicationInterf = null;
            // A null or empty collection gives null, which the caller turns into an exception. A
            // non-empty collection with no communication DTM above it throws here directly.
            if (projectNodeCollection != null)
            {
                if (projectNodeCollection.Count > 0)
                {
                    IPACTwareProjectNode commDTMNode = GetParentCommDTM(projectNodeCollection);
                    if (commDTMNode != null)
                    {
                        communicationInterf = FindAndGetChannel(commDTMNode);
                    }
                    else
                    {
                        throw new NullReferenceException("No parent comm/gateway DTM found!");
                    }
                }
            }
            return communicationInterf;
        }

        /// <summary>
        /// Returns the channel of the communication DTM whose name matches the tag name of the
        /// device's parent channel node. When no channel name matches, the loop ends and null is
        /// returned, which the caller treats as no parent channel found.
        /// </summary>
        private IFdtCommunication FindAndGetChannel(IPACTwareProjectNode commDTMNode)
        {
            IFdtCommunication iFdtCommunication = null;
            if (commDTMNode == null)
            {
                throw new NullReferenceException("Comm DTM project node could not be null!");
            }
            IDtmChannel iDtmChannel = commDTMNode.GetObjectPointer() as IDtmChannel;
            if (iDtmChannel != null)
            {
                // A null or empty channel collection is an error here, not a null result.
                IFdtChannelCollection iFdtChannelCollection = iDtmChannel.GetChannels();
                if (iFdtChannelCollection != null && iFdtChannelCollection.Count > 0)
                {
                    foreach (IFdtChannel iFdtChannel in iFdtChannelCollection)
                    {
                        string iFdtChannelName = GetIFdtChannelName(iFdtChannel);
                        IPACTwareProjectNode parentChannelPN = GetParentChannelProjectNode();
                        // The parent channel node is looked up again for each channel in the loop;
                        // it is the first parent of the associated device node and must be of
                        // channel type.
                        if (iFdtChannelName == parentChannelPN.Tagname)
                        {
                            iFdtCommunication = iFdtChannel as IFdtCommunication;
                            if (iFdtCommunication != null)
                            {
                                // The first matching channel wins. A match that is not an
                                // IFdtCommunication throws instead of going on to the remaining
                                // channels.
                                break;
                            }
                            else
                            {
                                throw new NullReferenceException(string.Format("Error: Found IFdtChannel with name '{0}', but casting it as IFdtCommunication did not succeed."
                                    , iFdtChannelName));
                            }
                        }
                    }
                }
                else
                {
                    throw new Exception(string.Format("No channels found on CommDTM '{0}'!", commDTMNode.Caption));
                }
            }
            else
            {
                throw new NullReferenceException("Error on casting CommDtm as IDtmChannel!");
            }

            if (commDTMNode != null)
            {
                // Releases the pointer taken for the IDtmChannel cast before the channel is
                // returned.
                commDTMNode.ReleaseObjectPointer();
            }

            return iFdtCommunication;
        }

        /// <summary>
        /// Gets the name compared with the channel node's Tagname from the channel path.
        /// clsStringUtil.NextString is called on the path with '/' as separator, and whatever
        /// remains in path afterwards is the name; a null or empty path, or an empty remainder,
        /// gives null.
        /// </summary>
        private string GetIFdtChannelName(IFdtChannel iFdtChannel)
        {
            string result = null;

            string path = iFdtChannel.GetChannelPath();
            if(!string.IsNullOrEmpty(path))
            {
                string node = "";
                clsStringUtil.NextString(ref path, "/", ref node, false);
                if (!string.IsNullOrEmpty(path))
                {
                    result = path;
                }
            }

            return result;
        }

        /// <summary>
        /// Returns the device node's first parent, taken at GlobalConstants.ONE_BASED_INDEX, when
        /// it is a channel node. It returns null when the node or its parents are missing, and
        /// throws when the first parent is of another type.
        /// </summary>
        private IPACTwareProjectNode GetParentChannelProjectNode()
        {
            IPACTwareProjectNode projectNode = null;
            if (mAssociatedProjectNode != null && mAssociatedProjectNode.Parents != null && mAssociatedProjectNode.Parents.Count > 0)
            {
                if (mAssociatedProjectNode.Parents.Item(GlobalConstants.ONE_BASED_INDEX).Typ == PACTwareEnumProjectNodeTyp.ID_CHANNEL)
                {
                    projectNode = mAssociatedProjectNode.Parents.Item(GlobalConstants.ONE_BASED_INDEX);
                }
                else
                {
                    throw new Exception(string.Format("Parent node of node '{0}' is not a channel node!", mAssociatedProjectNode.Caption));
                }
            }

            return projectNode;
        }

        /// <summary>
        /// Find all dtms by theirs category and type and filter "Comm"/"GatewayComm".
        /// </summary>
        /// <param name="parentNodeCollection">Nodes beneath the actual ProjectNode, here CommDTM-Node have to be in.</param>
        /// <returns>IPACTwareProject-Pointer to the found CommDTM-Node.</returns>
        private IPACTwareProjectNode GetParentCommDTM(IPACTwareProjectNodeCollection parentNodeCollection)
        {
            IPACTwareProjectNode commDTMNode = null;
            if (parentNodeCollection.Count > 0)
            {
                // Only the first parent at each level is examined, so the search follows a single
                // chain upward rather than every parent.
                IPACTwareProjectNode node = parentNodeCollection.Item(GlobalConstants.ONE_BASED_INDEX);
                if (node != null)
                {
                    IDtmChannel iDtmChannel = node.GetObjectPointer() as IDtmChannel;
                    // A node whose object is an IDtmChannel ends the search: it is returned when
                    // GetChannels gives a collection, and null is returned otherwise. Any other
                    // node sends the search on to its own first parent, level by level, until a
                    // node with an IDtmChannel object is reached or a level has no parents.
                    if (iDtmChannel != null)
                    {
                        //NOTE:Every DtmChannel has always 1 (or more) subchannels.
                        //     The number of subchannels rather than the object type should be checked, 
                        //     because sometimes the object of the commDTm was null when IIP has been used.
                        if (iDtmChannel.GetChannels() != null)
                        {
                            commDTMNode = node;
                        }
                    }
                    else
                    {
                        //recursively search for "parent commDTM node"
                        commDTMNode = GetParentCommDTM(node.Parents);
                    }
                }
                else
                {
                    throw new Exception("Error on casting as IPACTwareProjectNode");
                }

                if (node != null)
                {
                    // The pointer is released once the check is done, so the caller gets only the
                    // node and must ask for its object pointer again, as FindAndGetChannel does.
                    node.ReleaseObjectPointer();
                }
            }
            return commDTMNode;
        }

        /// <summary>
        /// Extracts the tag from given fdt xml.
        /// </summary>
        /// <param name="parametersXml">The xml that contains the tag.</param>
        /// <returns>The tag of the DTM (or null if not found).</returns>
        private string GetFdtTag(string parametersXml)
        {
            string tag = null;
            // The parameter string is loaded into a new clsXml on each call. The tag is the
            // attribute named by FDT_TAG_ATTRIBUTE_NAME on the node at FDT_TAG_XPATH, and it stays
            // null when that node is absent.
            clsXml tempXml = new clsXml();
            tempXml.XmlStream = parametersXml;
            XmlNode node = tempXml.SelectSingleNode(GlobalConstants.FDT_TAG_XPATH);
            if (node != null)
            {
                tag = XmlUtil.GetAttributeValue(node, GlobalConstants.FDT_TAG_ATTRIBUTE_NAME);
            }
            return tag;
        }
        /// <summary>
        /// Extracts the SlaveAddress of the DTM from given fdt xml.
        /// </summary>
        /// <param name="parametersXml">The xml that contains the SlaveAddress.</param>
        /// <returns>The SlaveAddress of the DTM (or int.MinValue if not found).</returns>
        private int GetSlaveAddress(string parametersXml)
        {
            // int.MinValue is the not-found marker that UpdateDeviceDiagnosis checks for.
            int address = int.MinValue;
            clsXml tempXml = new clsXml();
            tempXml.XmlStream = parametersXml;
            XmlNode node = null;
            node = tempXml.SelectSingleNode(GlobalConstants.SLAVE_ADDRESS_XPATH);
            if (node != null)
            {
                address = XmlUtil.GetAttributeValueAsInt32(node, GlobalConstants.SLAVE_ADDRESS_ATTRIBUTE_NAME);
            }
            else
            {
                // The master-slave bus XPath is tried only when the first XPath finds no node;
                // when the first path finds a node, that node alone decides the result.
                node = tempXml.SelectSingleNode(GlobalConstants.SLAVE_ADDRESS_MASTERSLAVEBUS_XPATH);
                if (node != null)
                {
                    address = XmlUtil.GetAttributeValueAsInt32(node, GlobalConstants.SLAVE_ADDRESS_MASTERSLAVEBUS_ATTR_NAME);
                }

            }
            return address;
        }

        /// <summary>
        /// Updates project node data.
        /// </summary>
        private void UpdateProjectNodeDiagnosisData()
        {
            // Update stored informations of project node
            IPACTwareProjectNodeDiagnosis projectNodeDiagnosis = mAssociatedProjectNode as IPACTwareProjectNodeDiagnosis;
            // The associated node must also implement IPACTwareProjectNodeDiagnosis. Otherwise the
            // exception below reaches the catch of the disconnect callback.
            if (projectNodeDiagnosis != null)
            {
                projectNodeDiagnosis.State = mDiagnosisState;
                // The timestamp is in local time. The event arguments read state and timestamp
                // back from the node, so listeners see exactly what was stored.
                projectNodeDiagnosis.TimeStamp = DateTime.Now;
                // Raise event
                RaiseEventOnUpdateDeviceDiagnosisState(this, new OnDiagnosisUpdateEventArgs(projectNodeDiagnosis, true, projectNodeDiagnosis.State, projectNodeDiagnosis.TimeStamp));
            }
            else
            {
                string errorMessage = "Error on casting project node of scan compenent as IPACTwareProjectNodeDiagnosis.";
                throw new Exception(errorMessage);
            }
        }

        #region IFdtCommunicationEvents Members
        /// <summary>
        /// An abort confirmation is only logged; the diagnosis state and the stored node data are
        /// left as they are.
        /// </summary>
        void IFdtCommunicationEvents.OnAbort(string communicationReference)
        {
            // Log fdt-response
            Logging.Log.FdtResponse(mAssociatedProjectNode, FDTCALL_OnAbort, "Communication reference = " + communicationReference, null, this);
        }

        void IFdtCommunicationEvents.OnConnectResponse(string invokeId, string response)
        {
            modDebug.TraceIn();
            try
            {
                // While cancelled, a late connect response is logged and otherwise ignored, so no
                // subclass hook runs for an aborted scan.
                if (!IsCanceled)
                {
                    // The response is logged before the invoke id check, so stale responses still
                    // show up in the FDT log.
                    Logging.Log.FdtResponse(mAssociatedProjectNode, FDTCALL_OnConnectResponse, "Response invokeId = " + invokeId, response, this);

                    // Check invokeId
                    if (invokeId != mCurrentRequestId)
                    {
                        // Received invokeId is wrong, ignore
                        string message = string.Format("Error in IFdtCommunicationEvents.OnConnectResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!", mAssociatedProjectNode.Caption, mCurrentRequestId);
                        // A response with a different invoke id, such as one left over from an
                        // earlier update, only goes to the debug log. No exception is raised and
                        // the state is not changed.
                        GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, message);
                        Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnConnectResponse, message, null, this);
                    }
                    else
                    {
                        // Check for empty/zero responses
                        if (response == null || response == "")
                        {
                            string message = string.Format(
                                    "Error in IFdtCommunicationEvents.OnConnectResponse of DTM '{0}': ConnectResponse xml is empty!"
                                    , mAssociatedProjectNode.Caption);
                            throw new Exception(message);
                        }
                        // The reference is stored in the field before the hook runs, so the
                        // subclass and any later Cancel both use the same value.
                        mCommunicationReference = GetCommunicationReference(response);
                        if (!string.IsNullOrEmpty(mCommunicationReference))
                        {
                            // The connect response is passed on only when it yields a non-empty
                            // communication reference. Otherwise the state becomes NOT_SUPPORTED
                            // through the catch.
                            OnConnectResponse(response, mCommunicationReference);
                        }
                        else
                        {
                            string message = string.Format(
                                    "Error in IFdtCommunicationEvents.OnConnectResponse of '{0}' of DTM '{1}'"
                                    + "while trying to read communication reference from connect response xml!"
                                    + "\n\nResponse xml:\n{2}"
                                    , this.GetType().FullName, mAssociatedProjectNode.Caption, response);
                            throw new Exception(message);
                        }
                    }
                }
                else
                {
                    Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnConnectResponse, 
                        GlobalConstants.MESSAGE_CommunicationAlreadyCancelled, response, this);
                }
            }
            catch (Exception ex)
            {
                // Exceptions in a callback are logged and the state is set to NOT_SUPPORTED
                // through the helper. Nothing is thrown back into the calling channel.
                LogExceptionErrorAndSetDiagnosisStateToPassive(ex,response,FDTCALL_OnConnectResponse);
            }

            modDebug.TraceOut();
        }

        /// <summary>
        /// Unlike the connect and transaction callbacks, this one does not reject a null or empty
        /// response; a matching invoke id alone is enough to store the state.
        /// </summary>
        void IFdtCommunicationEvents.OnDisconnectResponse(string invokeId, string response)
        {
            modDebug.TraceIn();
            try
            {
                if (!IsCanceled)
                {
                    Logging.Log.FdtResponse(mAssociatedProjectNode, FDTCALL_OnDisconnectResponse, "Response invokeId = " + invokeId, response, this);

                    // Check invokeId
                    if (invokeId != mCurrentRequestId)
                    {
                        // Received invokeId is wrong, ignore
                        string message = string.Format("Error in IFdtCommunicationEvents.OnDisconnectResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!"
                            , mAssociatedProjectNode.Caption, mCurrentRequestId);
                        GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, message);
                        Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnDisconnectResponse, message, null, this);
                    }
                    else
                    {
                        // Whatever value mDiagnosisState holds at this moment is what the project
                        // node and the event listeners receive.
                        UpdateProjectNodeDiagnosisData();
                    }
                }
                else
                {
                    Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnDisconnectResponse, GlobalConstants.MESSAGE_CommunicationAlreadyCancelled, response, this);
                }
            }
            catch (Exception ex)
            {
                // A failure in UpdateProjectNodeDiagnosisData, such as the failed cast, is handled
                // here together with the response and the disconnect call name.
                LogExceptionErrorAndSetDiagnosisStateToPassive(ex, response, FDTCALL_OnDisconnectResponse);
            }
            modDebug.TraceOut();
        }

        /// <summary>
        /// Uses the same cancellation and invoke id rules as the connect response; only a valid,
        /// non-empty response reaches the subclass hook.
        /// </summary>
        void IFdtCommunicationEvents.OnTransactionResponse(string invokeId, string response)
        {
            try
            {
                modDebug.TraceIn();
                if (!IsCanceled)
                {
                    Logging.Log.FdtResponse(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, "Response invokeId = " + invokeId, response, this);

                    // Check invokeId
                    if (invokeId != mCurrentRequestId)
                    {
                        // Received invokeId is wrong, ignore
                        string message = string.Format("Error in IFdtCommunicationEvents.OnTransactionResponse of '{0}' of DTM '{1}'. Response invoke id does not equal to current request id({2})!"
                            , this.GetType().FullName, mAssociatedProjectNode.Caption, mCurrentRequestId);
                        GlobalVariables.PWLog3.Add(this, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, message);
                        Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, message, null, this);
                    }
                    else
                    {
                        // Check for empty/zero responses
                        if (response == null || response == "")
                        {
                            string message = string.Format(
                                    "Error in IFdtCommunicationEvents.OnTransactionResponse of '{0}' of DTM '{1}': TransactionResponse xml is empty!"
                                    , this.GetType().FullName, mAssociatedProjectNode.Caption);
                            // An empty transaction response is logged as an error before the
                            // throw, in addition to the logging done by the catch.
                            Logging.Log.Error(mAssociatedProjectNode, FDTCALL_OnTransactionResponse, message, null, this);
                            throw new Exception(message);
                        }

                        // The hook is reached only with a non-empty response that carries the
                        // current invoke id while not cancelled.
                        OnTransactionResponse(response);
                    }
                }
                else
                {
                    Logging.Log.Info(mAssociatedProjectNode, FDTCALL_OnTransactionResponse,
                        GlobalConstants.MESSAGE_CommunicationAlreadyCancelled, response, this);
                }
                modDebug.TraceOut();
            }
            catch (ProfibusProfileNotSupportedException ex)
            {
                // In this catch, diagnosis state has be set to "Unsupported".
                LogExceptionError(ex, response, FDTCALL_OnTransactionResponse, PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED);
            }
            catch (Exception ex)
            {
                // The profile exception has its own handler listed before this one, and it passes
                // an explicit state to LogExceptionError. Every other exception takes this general
                // path, and neither handler rethrows into the channel.
                LogExceptionErrorAndSetDiagnosisStateToPassive(ex, response, FDTCALL_OnTransactionResponse);
            }
        }
        #endregion

        #region Abstract methods

        /// <summary>
        /// Must return the reference contained in the connect response XML; a null or empty result
        /// makes the connect callback fail and end in its catch.
        /// </summary>
        protected abstract string GetCommunicationReference(string connectResponseXml);
        /// <summary>
        /// Receives mCommunicationReference as it stands when Cancel runs.
        /// </summary>
        protected abstract string CreateProtocolSpecificAbort(string communicationReference);
        /// <summary>
        /// Receives the tag and the address read from the FDT parameters; a null or empty result
        /// stops the update before the channel is contacted.
        /// </summary>
        protected abstract string CreateProtocolSpecificConnectRequest(string fdtTag,int slaveAddress);
        /// <summary>
        /// Builds the request that ends the connection identified by the reference from the connect
        /// response.
        /// </summary>
        protected abstract string CreateProtocolSpecificDisconnectRequest(string communicationReference);
        /// <summary>
        /// Called only for a response that arrives while not cancelled, carries the current invoke
        /// id and yields a non-empty reference. An exception thrown here ends in the connect
        /// callback's catch.
        /// </summary>
        protected abstract void OnConnectResponse(string response, string communicationReference);
        /// <summary>
        /// A ProfibusProfileNotSupportedException thrown here sets the state to Unsupported. Any
        /// other exception sets it to NOT_SUPPORTED as well.
        /// </summary>
        protected abstract void OnTransactionResponse(string response);

        #endregion
    }
}
