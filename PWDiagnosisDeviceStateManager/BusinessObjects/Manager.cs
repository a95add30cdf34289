/*
 * Builds a tree of diagnosis-capable devices from a project, either under one given project node
 * or under a synthetic host PC root that holds every parentless diagnosis device, and manages
 * selection, protocol filtering and persistence over that tree. The constructor gathers the
 * distinct protocols used anywhere in the tree and hooks each device node's state changes and the
 * kernel's two diagnosis events; all of these feed RefreshGUI, which raises DoRefreshEvent for
 * device nodes only. Saving writes the selected protocol and node IDs as XML into the root node,
 * or into each host PC child, and loading replays them through ReselectProtocolEvent and node
 * selection. Dispose detaches every handler the constructor attached, so it has to be called
 * before the manager is dropped.
 */
using System.Drawing;
using System.Windows.Forms;
using System;
using System.Xml;
using System.Collections;
using System.Collections.Generic;

using PWID;
using PWCommon;

namespace PWDiagnosisDeviceStateManager.BusinessObjects   // Do not change
{
    // The project descriptor
    public class Manager : IPACTwareProjectNodeEvents, PWID.IPACTwareDescriptor, IDisposable
    {
        /// <summary>
        /// Used to look nodes up by ID, both to check that a tree node still exists in the project
        /// and to resolve IDs in GetNode.
        /// </summary>
        private IPACTwareProject mPWProject = null;
        /// <summary>
        /// Distinct protocols used by any node in the tree, compared by Id; filled once in the
        /// constructor and searched when restoring saved protocol IDs.
        /// </summary>
        private System.Collections.ArrayList mCollectedProtocols = null;
        /// <summary>
        /// Set from outside; this class only reads it when writing persistent data.
        /// </summary>
        private System.Collections.ArrayList mSelectedProtocols = null;
        private System.Collections.ArrayList mCurrentlySelectedDeviceNodes = null;
        /// <summary>
        /// Either a Node wrapping the given root or a plain Traversable acting as the host PC; the
        /// code tells the two apart by testing `as Node`.
        /// </summary>
        private Traversable mRootNode = null;

        public Traversable RootNode
        {
            get { return mRootNode; }
        }

        public System.Collections.ArrayList CollectedProtocols
        {
            get { return mCollectedProtocols; }
        }
        public System.Collections.ArrayList SelectedProtocols
        {
            get{ return mSelectedProtocols; }
            set { mSelectedProtocols = value; }
        }
        public System.Collections.ArrayList CurrentlySelectedDeviceNodes
        {
            // The list is rebuilt on every read and the field is replaced, so a list returned
            // earlier is not updated by later reads.
            get 
            {
                mCurrentlySelectedDeviceNodes = new System.Collections.ArrayList();
                GetCurrentlySelectedDeviceNodes(ref mCurrentlySelectedDeviceNodes, mRootNode);    
                return mCurrentlySelectedDeviceNodes;
            }
        }

        /// <summary>
        /// Raised by RefreshGUI; the flag is true when the refresh comes from a kernel diagnosis
        /// update and false when it comes from a node state change.
        /// </summary>
        public delegate void RefreshNecessaryHandler(Node n, bool isCalledByDiagnosisUpdateEvent);
        public RefreshNecessaryHandler DoRefreshEvent;

        /// <summary>
        /// Raised during loading once for each stored protocol ID that matches a collected
        /// protocol.
        /// </summary>
        public delegate void ReselectProtocolHandler(IPACTwareProtocol p);
        public ReselectProtocolHandler ReselectProtocolEvent;        

        public delegate void BeforeStartDiagnosisUpdateDelegate(object sender, Node node);
        public event BeforeStartDiagnosisUpdateDelegate BeforeStartDiagnosisUpdateEvent;
        
        
        /// <summary>
        /// Filled lazily by the id getter.
        /// </summary>
        private string mIPACTwareDescriptor_id = "";
        private IPACTwareKernel mPWBO = null;

        
        public Manager(IPACTwareKernel pwbo, IPACTwareProject proj, IPACTwareProjectNode root)
        {
            mPWProject = proj;
            mPWBO = pwbo;

            // With no root, a host PC root is built from the project's device nodes instead.
            if (root == null)
            {
                ArrayList hostChilds = new ArrayList();

                // The project collection is 1-based, so the loop runs from 1 to Count inclusive.
                for (int iCounter = 1; iCounter <= proj.Collection.Count; iCounter++)
                {
                    IPACTwareProjectNode pn = proj.Collection.Item(iCounter);

                    if (pn.Typ == PACTwareEnumProjectNodeTyp.ID_DEVICE && pn is IPACTwareProjectNodeDiagnosis)
                    {
                        // Devices that have a parent are skipped, so only top-level diagnosis
                        // devices become direct children of the host PC root.
                        if (pn.Parents == null || pn.Parents.Count < 1)
                        {
                            hostChilds.Add(pn);
                        }
                    }
                }

                mRootNode = new Traversable(hostChilds);
            }
            else
            {
                mRootNode = new Node(root);
            }


            // Must exist before CollectProtocols runs, because ProtocolAlreadyAdded reads it.
            mCollectedProtocols = new System.Collections.ArrayList();
            CollectProtocols(mRootNode);

            // Registration walks the finished tree, so it has to follow the tree construction
            // above.
            RegisterNodeEvents(mRootNode);
            
            (mPWBO as IPACTwareDiagnosis2).BeforeStartDiagnosisUpdate += new BeforeStartDiagnosisUpdateEventHandler(BeforeStartDiagnosisUpdateEventHandler);
            (mPWBO as IPACTwareDiagnosis).OnDiagnosisUpdate += new OnDiagnosisUpdateEventHandler(OnDiagnosisUpdateEventHandler);
        }

        #region Event handler

        /// <summary>
        /// Maps the kernel's project node to its Node in this tree and forwards it; a node that is
        /// not in this tree raises nothing.
        /// </summary>
        private void BeforeStartDiagnosisUpdateEventHandler(object sender, IPACTwareProjectNode projectNode)
        {
            modDebug.TraceIn();

            Node updatedNode = GetNodeToUpdate(mRootNode, projectNode);
            if (updatedNode != null && BeforeStartDiagnosisUpdateEvent != null)
            {
                BeforeStartDiagnosisUpdateEvent(this, updatedNode);
            }

            modDebug.TraceOut();
        }

        /// <summary>
        /// Clears the flag only on device DTM nodes but descends through every node; Childs is
        /// never null, so the loop needs no check.
        /// </summary>
        public void SetAllNodesIsCurrentlyScannedPropertyToFalse(Traversable parent)
        {
            Node nodeToCheck = parent as Node;
            if (nodeToCheck != null && nodeToCheck.IsNodeDeviceDTM)
            {
                nodeToCheck.IsCurrentlyScanned = false;
            }

            foreach (Traversable childNode in parent.Childs)
            {
                SetAllNodesIsCurrentlyScannedPropertyToFalse(childNode);
            }
        }
        
        /// <summary>
        /// A diagnosis update for a node in this tree triggers a GUI refresh flagged as coming from
        /// the diagnosis event.
        /// </summary>
        private void OnDiagnosisUpdateEventHandler(object sender, IOnDiagnosisUpdateEventArgs e)
        {
            modDebug.TraceIn();

            IPACTwareProjectNode updatedProjectNode = e.Node as IPACTwareProjectNode;
            Node updatedManagerNode = GetNodeToUpdate(mRootNode, updatedProjectNode);
            if (updatedManagerNode != null)
            {
                RefreshGUI(updatedManagerNode, true);
            }

            modDebug.TraceOut();
        }
        
        /// <summary>
        /// Depth-first search that matches a Node whose ProjectNode is the same reference as the
        /// updated node and returns the first match, or null if none is found.
        /// </summary>
        private Node GetNodeToUpdate(Traversable currentNodeToCheck, IPACTwareProjectNode updatedProjectNode)
        {            
            Node nodeToUpdate = null;

            try
            {
                Node currentManagerNode = currentNodeToCheck as Node;
                if (currentManagerNode != null && currentManagerNode.ProjectNode == updatedProjectNode)
                {
                    nodeToUpdate = currentManagerNode;
                }
                else
                {
                    // Stops at the first child subtree that yields a match, so later siblings are
                    // not searched.
                    if (currentNodeToCheck.Childs != null && currentNodeToCheck.Childs.Length > 0)
                    {
                        for (int i = 0; i < currentNodeToCheck.Childs.Length; i++)
                        {
                            Node nodeToCheck = (Node)currentNodeToCheck.Childs[i];
                            nodeToUpdate = GetNodeToUpdate(nodeToCheck, updatedProjectNode);
                            if (nodeToUpdate != null)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is reported to the shared error handler and this subtree counts as
                // having no match, so a parent's loop continues with the next child.
                string message = "Error in GetNodeToUpdate of class PWDiagnosisDeviceStateManager.BusinessObjects.Manager!";
                GlobalVariables.PWErrorHandler.Add(currentNodeToCheck as PWID.IPACTwareDescriptor, message + System.Environment.NewLine + ex.ToString());
                nodeToUpdate = null;
            }

            return nodeToUpdate;
        }
        #endregion

        #region Private helper functions

        
        /// <summary>
        /// Linear scan by Id, so the whole collection costs time proportional to the number of
        /// protocols times the number of protocol entries visited.
        /// </summary>
        private bool ProtocolAlreadyAdded(IPACTwareProtocol prot)
        {
            bool isAdded = false;
            IPACTwareProtocol tempProt = null;
            for (int i = 0; i < mCollectedProtocols.Count; i++)
            {
                tempProt = mCollectedProtocols[i] as IPACTwareProtocol;
                if (tempProt.Id == prot.Id)
                {
                    isAdded = true;
                    break;
                }
            }
            return isAdded;
        }

        // Searches a node in the tree graph which is identified by his given ID    
        private Node GetNodeForID(string id, Traversable t) 
        {
            // Depth-first search by the Node's ID string; the first match in pre-order wins.
            Node manNode = t as Node;
            if (manNode != null && manNode.ID == id)
                return manNode;
            
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i = 0; i < t.Childs.Length; i++)
                {
                    Node result = GetNodeForID(id, t.Childs[i]);
                    if (result != null)
                        return result;
                }
            }

            return null;
        }

        // Searches a protocol which is identified by his given ID    
        private IPACTwareProtocol GetProtocolForID(string id)
        {
            IPACTwareProtocol protocol = null;

            // Returns the first collected protocol with this Id, or null, which makes the caller
            // skip it.
            foreach (IPACTwareProtocol nextProtocol in mCollectedProtocols)
            {
                if (nextProtocol.Id == id)
                {
                    protocol = nextProtocol;
                    break;
                }
            }

            return protocol;
        }

        // Selects Traversables lying under a given node by given protocols
        public void SelectByProtocol(ArrayList protocols, Traversable t)
        {
            if (protocols == null || t == null)
            {
                return;
            }

            // Non-device nodes and the host PC root keep their Selected value; only their children
            // are visited.
            Node pn = t as Node;

            // Check if pn is device DTM
            if (pn != null)
            {
                if (pn.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                {
                    // Selected is cleared first, so a device ends up selected only if one of its
                    // protocols matches.
                    ArrayList usedProts = pn.GetUsedProtocols();
                    // Clearing first means a device with no matching protocol ends deselected.
                    pn.Selected = false;

                    // Example: a device using protocols {A, B} with protocols = {B}: A matches
                    // nothing, B sets Selected and the inner loop breaks, then the outer check
                    // stops the scan.
                    foreach (IPACTwareProtocol nextProt in usedProts)
                    {
                        foreach (IPACTwareProtocol protToSelect in protocols)
                        {
                            if (nextProt.Id == protToSelect.Id)
                            {
                                pn.Selected = true;
                                break;
                            }
                        }

                        // Dont select the node more than one time
                        if (pn.Selected == true)
                        {
                            break;
                        }
                    }
                }
            }

            // Check all childs of pn
            if (t.Childs != null && t.Childs.Length > 0)
            {
                foreach (Traversable next in t.Childs)
                {
                    SelectByProtocol(protocols, next);                    
                }
            }
        }

        /// <summary>
        /// Sets every device node in the subtree to INACTIVE; other nodes keep their state.
        /// </summary>
        public void ResetNodeStates(Traversable t)
        {
            Node pn = t as Node;

            // Check if pn is device dtm
            if (pn != null)
            {
                if (pn.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                {
                    pn.NodeState = NodeState.INACTIVE;
                }
            }

            // Check all childs of pn
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i = 0; i < t.Childs.Length; i++)
                {
                    ResetNodeStates(t.Childs[i]);
                }
            }

        }

        /// <summary>
        /// Maps each diagnosis state to the priority value of the same meaning; any value not
        /// listed falls back to NotSupported, like NOT_SUPPORTED itself.
        /// </summary>
        public static DiagnosisStatePriority GetDiagnosisStatePriority(PACTwareEnumProjectNodeDiagnosisState diagnosisState)
        {
            DiagnosisStatePriority retVal = DiagnosisStatePriority.NotSupported;
            switch (diagnosisState)
            {
                case PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED:
                    retVal = DiagnosisStatePriority.NotSupported;                    
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_PASSIVE:
                    retVal = DiagnosisStatePriority.DiagnosisPassive;                    
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.DIAGNOSIS_ACTIVE:
                    retVal = DiagnosisStatePriority.DiagnosisActive;
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.MAINTENANCE_REQUIRED:
                    retVal = DiagnosisStatePriority.MaintenanceRequired;
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.OUT_OF_SPECIFICATION:
                    retVal = DiagnosisStatePriority.OutOfSpecification;
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.CHECK_FUNCTION:
                    retVal = DiagnosisStatePriority.CheckFunction;
                    break;

                case PACTwareEnumProjectNodeDiagnosisState.FAILURE:
                    retVal = DiagnosisStatePriority.Failure;
                    break;

                default:
                    retVal = DiagnosisStatePriority.NotSupported;
                    break;
            }

            return retVal;
        }

        #region Register and Unregister NodeEventSinks
        // Register NodeEventSink of projectnodes as eventlistener
        private void RegisterNodeEvents(Traversable t)
        {

            // Only device nodes get this manager as event sink and have their state changes routed
            // to RefreshGUI.
            Node pn = t as Node;
            
            // Check if pn is device DTM
            if (pn != null)
            {
                if (pn.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                {
                    pn.AddNodeEventSink(this);
                    pn.NodeStateChanged += new Node.NodeStateChangedHandler(RefreshGUI);
                }
            }            

            // Check all childs of pn
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i = 0; i < t.Childs.Length; i++)
                {
                    RegisterNodeEvents(t.Childs[i]);
                }
            }
        }

        // Unregister NodeEventSink of projectnodes as eventlistener
        private void UnregisterNodeEvents(Traversable t)
        {
            // Unlike registration, this runs for every Node and also detaches the Node from its
            // own ProjectNode's event sinks.
            Node pn = t as Node;

            if (pn != null)
            {
                pn.RemoveNodeEventSink(this); // remove Node as response to Node events firing by its own ProjectNode
                pn.ProjectNode.RemoveEventSink(pn); // remove Node as listener to ProjectNode events
                pn.NodeStateChanged -= RefreshGUI;
            }
            

            // Check all childs of pn
            if (t.Childs.Length > 0)
            {
                for (int i = 0; i < t.Childs.Length; i++)
                {
                    UnregisterNodeEvents(t.Childs[i]);
                }
            }
        }
        #endregion
        
        // Collects all supported and required protocols from the given ProjectNode
        private void CollectProtocols(Traversable t)
        {
            if (t == null)
            {
                return;
            }

            // Protocols are gathered from every Node, not only from device nodes.
            Node pn = t as Node;

            // Check if pn is device DTM
            if (pn != null)
            {
                ArrayList usedProts = pn.GetUsedProtocols();

                for (int i = 0; i < usedProts.Count; i++)
                {
                    IPACTwareProtocol nextProt = usedProts[i] as IPACTwareProtocol;
                    // Entries that are not protocols are skipped; duplicates by Id are added once.
                    if (nextProt != null)
                    {
                        if (!ProtocolAlreadyAdded(nextProt))
                        {
                            mCollectedProtocols.Add(nextProt);
                        }
                    }
                }
            }

            // Check all childs of pn
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int i = 0; i < t.Childs.Length; i++)
                {
                    CollectProtocols(t.Childs[i]);
                }
            }
        }

        /// <summary>
        /// Handler for node state changes; passing false lets listeners tell these from diagnosis
        /// updates.
        /// </summary>
        private void RefreshGUI(Node n){
            RefreshGUI(n, false);
        }

        private void RefreshGUI(Node n, bool isCalledByDiagnosisUpdateEvent)
        {
            // Non-device nodes and a missing listener lead to no refresh.
            if (n != null
                && n.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE
                && DoRefreshEvent != null)
            {
                DoRefreshEvent(n, isCalledByDiagnosisUpdateEvent);
            }
        }

        /// <summary>
        /// Pre-order walk that adds device DTM nodes whose Selected is true.
        /// </summary>
        private void GetCurrentlySelectedDeviceNodes(ref ArrayList currentlySelectedNodes, Traversable traversableNode)
        {
            Node node = traversableNode as Node;
            if (node != null && node.IsNodeDeviceDTM && node.Selected)
            {
                currentlySelectedNodes.Add(node);
            }

            if (traversableNode.Childs != null && traversableNode.Childs.Length > 0)
            {
                for (int i = 0; i < traversableNode.Childs.Length; i++)
                {
                    GetCurrentlySelectedDeviceNodes(ref currentlySelectedNodes, traversableNode.Childs[i]);
                }
            }
        }

        public List<Traversable> CurrentlySelectedDeviceNodesSorted
        {
            get {
                // List<Traversable>.Sort uses the generic IComparable<Traversable>, so this orders
                // by SortIndex, not by Name.
                List<Traversable> traversablesSorted = new List<Traversable>();
                foreach (Traversable traversable in CurrentlySelectedDeviceNodes){
                    traversablesSorted.Add(traversable);
                }
                traversablesSorted.Sort();
                return traversablesSorted;
            }
        }
        #endregion

        #region IPACTwareDescriptor implementation

        /// <summary>
        /// Descriptor notifications from the device nodes are accepted and ignored.
        /// </summary>
        public void OnCaption(IPACTwareDescriptor descriptor, string caption) {}
        public void OnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state) {}
        public void OnIcon(IPACTwareDescriptor descriptor, Icon icon) {}
        public void OnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state) {}
        public void OnVisible(IPACTwareDescriptor descriptor, bool visible) {}

        public void Dispose()
        {
            // Undoes the node-level hooks made by RegisterNodeEvents.
            UnregisterNodeEvents(mRootNode);

            (mPWBO as IPACTwareDiagnosis).OnDiagnosisUpdate -= new OnDiagnosisUpdateEventHandler(OnDiagnosisUpdateEventHandler);
            (mPWBO as IPACTwareDiagnosis2).BeforeStartDiagnosisUpdate -= new BeforeStartDiagnosisUpdateEventHandler(BeforeStartDiagnosisUpdateEventHandler);

            // Empties the list last handed out by CurrentlySelectedDeviceNodes before dropping it.
            if (mCurrentlySelectedDeviceNodes != null)
            {
                mCurrentlySelectedDeviceNodes.Clear();
                mCurrentlySelectedDeviceNodes = null;
            }
        }

        /// <summary>
        /// Created on first read as an upper-case GUID in braces and kept, so every later read
        /// returns the same value.
        /// </summary>
        public string id { get { if (string.IsNullOrEmpty(mIPACTwareDescriptor_id)) mIPACTwareDescriptor_id = Guid.NewGuid().ToString("B").ToUpper(); return mIPACTwareDescriptor_id; } }

        public PWID.PACTwareEnumObjectTyp typ { get { return PWID.PACTwareEnumObjectTyp.ID_OTHERS; } }

        public string version
        {
            get { return "4.1.0.41"; }
        }

        #endregion

        #region Persistent data

        #region Load
        /// <summary>
        /// A Node root loads its own stored data; a host PC root loads the stored data of each
        /// direct child in turn.
        /// </summary>
        public void LoadPersistentData()
        {
            Node pn = mRootNode as Node;

            // project child is of type device dtm -> directly load data
            if (pn != null)
            {
                ExecuteRestoreSelection(pn, false);
            }
            // project child is host pc -> iterate over it's childs
            else
            {
                foreach (Traversable childTraversable in mRootNode.Childs)
                {
                    // Children of the host PC root are always Nodes, created by the Traversable
                    // list constructor.
                    Node pnHostPcChild = (Node)childTraversable;
                    ExecuteRestoreSelection(pnHostPcChild, true);
                }
            }

        }

        private void ExecuteRestoreSelection(Node n, bool hasHostPcAsParent)
        {
            // An empty string means nothing was stored and the restore is skipped.
            string xmldata = n.GetPersistentData();
            if (xmldata != "")
            {
                RestoreSelection(xmldata);
            }
        }

        /// <summary>
        /// Selects every device DTM node in the subtree; other nodes keep their Selected value.
        /// </summary>
        private void SelectNodeAndItsChilds(Traversable n)
        {
            Node node = n as Node;

            if (node != null && node.IsNodeDeviceDTM)
            {
                node.Selected = true;
            }

            foreach (Traversable child in n.Childs)
            {
                SelectNodeAndItsChilds(child);
            }
        }

        private void RestoreSelection(string xmldata)
        {
            XmlDocument xmldoc = new XmlDocument();
            // Without a resolver, external DTDs or entities are not fetched while the XML is
            // parsed.
            xmldoc.XmlResolver = null;
            xmldoc.LoadXml(xmldata);

            // restore protocols
            XmlNodeList protocolNodes = xmldoc.SelectNodes("//Protocol");

            // "//Protocol" matches Protocol elements at any depth; protocols are replayed before
            // nodes, so stored node IDs are selected after the protocol listeners have run.
            string id = "";
            if (protocolNodes.Count > 0)
            {
                foreach (XmlNode nextNode in protocolNodes)
                {
                    id = nextNode.Attributes["id"].Value;
                    ReselectProtocol(id);
                }
            }

            // restore nodes
            XmlNodeList nodes = xmldoc.SelectNodes("//Node");
            // Each stored Node element selects the matching tree node; nodes not listed are left
            // as they are.
            string nodeID = "";
            if (nodes.Count > 0)
            {
                foreach (XmlNode nextNode in nodes)
                {
                    nodeID = nextNode.Attributes["id"].Value;
                    ReselectNode(nodeID);
                }
            }
        }

        /// <summary>
        /// Stored IDs that match no collected protocol are dropped silently.
        /// </summary>
        private void ReselectProtocol(string id)
        {
            IPACTwareProtocol protocol = GetProtocolForID(id);
            if (protocol != null)
            {
                if (ReselectProtocolEvent != null)
                {
                    ReselectProtocolEvent(protocol);
                }
            }
        }

        /// <summary>
        /// Only sets Selected to true and never clears it, and IDs not found in the tree are
        /// ignored.
        /// </summary>
        private void ReselectNode(string id)
        {
            Node node = GetNodeForID(id, mRootNode);
            if (node != null)
            {
                node.Selected = true;
            }
        }
        #endregion

        #region Save
        /// <summary>
        /// Example with protocol P1 and node N7 selected: &lt;?xml
        /// version="1.0"?&gt;&lt;PersistentData&gt;&lt;SelectedProtocols&gt;&lt;Protocol
        /// id="P1"/&gt;&lt;/SelectedProtocols&gt;&lt;SelectedNodes&gt;&lt;Node
        /// id="N7"/&gt;&lt;/SelectedNodes&gt;&lt;/PersistentData&gt;.
        /// </summary>
        private string GeneratePersistentData()
        {
            string xmlData = "<?xml version=\"1.0\"?><PersistentData>";
            xmlData += AddSelectedProtocols();
            xmlData += AddSelectedNodes();
            xmlData += "</PersistentData>";

            return xmlData;
        }

        private string AddSelectedProtocols()
        {
            string xmlData = "<SelectedProtocols>";

            // A null selection still produces an empty SelectedProtocols element.
            if (mSelectedProtocols != null)
            {
                foreach (IPACTwareProtocol nextProt in mSelectedProtocols)
                {
                    xmlData += string.Format("<Protocol id=\"{0}\"/>", nextProt.Id);
                }
            }

            xmlData += "</SelectedProtocols>";
            return xmlData;
        }

        private string AddSelectedNodes()
        {
            string xmlData = "<SelectedNodes>";

            // NodeEntries fills the list with finished Node elements in pre-order, which are then
            // joined in that order.
            ArrayList list = new ArrayList();
            NodeEntries(list, mRootNode);
            foreach (string id in list)
            {
                xmlData += id;
            }

            xmlData += "</SelectedNodes>";

            return xmlData; 
        }

        /// <summary>
        /// A node is written only if it still exists in the project, is a device and is selected;
        /// children are visited whatever the parent's result.
        /// </summary>
        private void NodeEntries(ArrayList list, Traversable t)
        {
            Node pn = t as Node;

            // Check if pn is device dtm
            if (pn != null)
            {
                if (IsProjectNodeAlive(pn))
                {
                    if (pn.Type == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                    {
                        if (pn.Selected)
                        {
                            list.Add(string.Format("<Node id=\"{0}\"/>", pn.ID));
                        }
                    }
                }
            }

            // Check all childs of pn
            if (t != null && t.Childs != null)
            {
                if (t.Childs != null && t.Childs.Length > 0)
                {
                    for (int i = 0; i < t.Childs.Length; i++)
                    {
                        NodeEntries(list, t.Childs[i]);
                    }
                }
            }
        }

        /// <summary>
        /// A Node counts as alive when the project still resolves its ID to a project node.
        /// </summary>
        private bool IsProjectNodeAlive(Node n)
        {
            if (n != null)
            {
                if (mPWProject.GetProjectNode(n.ID) != null)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The same document, covering the whole tree, is stored in the root node or in every live
        /// host PC child.
        /// </summary>
        public bool SavePersistentData()
        {
            Node pn = mRootNode as Node;

            // project child is of type device dtm -> directly save data
            if (pn != null)
            {
                // For a Node root, the result of SetPersistentData is returned.
                return pn.SetPersistentData(GeneratePersistentData());
            }
            // project child is host pc -> iterate over it's childs
            else
            {
                if (mRootNode != null)
                {
                    // Children that are no longer in the project are skipped, and the per-child
                    // results are not checked, so this branch returns true.
                    foreach (Traversable childTraversable in mRootNode.Childs)
                    {
                        Node pnHostPcChild = (Node)childTraversable;
                        if (IsProjectNodeAlive(pnHostPcChild))
                        {
                            pnHostPcChild.SetPersistentData(GeneratePersistentData());
                        }
                    }
                }

                return true;
            }
        }
        #endregion

        #endregion

        #region Property acces

        /// <summary>
        /// The search starts at the root's children, so the root itself is never returned; an ID
        /// the project cannot resolve yields null.
        /// </summary>
        public Node GetNode(string projectNodeId)
        {            
            IPACTwareProjectNode prjNode = mPWProject.GetProjectNode(projectNodeId);
            return FindNode(prjNode, mRootNode.Childs);
        }

        /// <summary>
        /// Depth-first search that matches a Node whose ID equals the project node's descriptor id,
        /// and stops at the first match.
        /// </summary>
        private Node FindNode(IPACTwareProjectNode projectNodeToFind, Traversable[] nodes)
        {
            Node resultNode = null;

            if (projectNodeToFind != null && nodes != null && nodes.Length > 0)
            {
                for (int i = 0; i < nodes.Length; i++)
                {
                    Node node = nodes[i] as Node;

                    if (node != null && ((IPACTwareDescriptor)projectNodeToFind).id == node.ID)
                    {
                        resultNode = node;
                    }
                    else
                    {
                        resultNode = FindNode(projectNodeToFind, nodes[i].Childs);
                    }

                    // exit if we found a non-null node
                    if (resultNode != null)
                    {
                        break;
                    }
                }
            }

            return resultNode;
        }

        public void SelectAllNodes()
        {
            // Starting at the root covers every device DTM node in the tree.
            SelectNodeAndItsChilds(mRootNode);
        }
        
        public bool PersistentDataExists()
        {
            return HasNodeOrChildsPersistentData(mRootNode);
        }

        /// <summary>
        /// Returns true as soon as any Node in the subtree has non-empty persistent data; a node
        /// that has data is not searched further.
        /// </summary>
        private bool HasNodeOrChildsPersistentData(Traversable nodeTraversable)
        {
            bool retVal = false;

            Node node = nodeTraversable as Node;
            if(node != null && !string.IsNullOrEmpty(node.GetPersistentData()))
            {
                retVal = true;
            }
            else if (nodeTraversable != null && nodeTraversable.Childs != null && nodeTraversable.Childs.Length > 0)
            {
                foreach (Traversable child in nodeTraversable.Childs)
                {
                    retVal = HasNodeOrChildsPersistentData(child);
                    if (retVal)
                    {
                        break;
                    }
                }
            }

            return retVal;
        }
        #endregion
    }
}
