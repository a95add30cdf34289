/*
 * Wraps a PACTware project node for the diagnosis device state manager. Tag, caption, type,
 * address, protocols and diagnosis values are read from the wrapped node on each access. When
 * constructed, the node registers itself as an event sink on its project node. Online-state
 * changes, selection changes and state changes all reach the same NodeStateChanged callback, which
 * the manager assigns. Diagnosis properties fall back to neutral defaults when the project node
 * lacks the diagnosis interface. The protocols a device actually uses are worked out once, by
 * matching its required protocols against what its parent supports, and then cached.
 */
using System.Drawing;
using System.Windows.Forms;
using System;
using System.Collections;

using PWID;
using PWCommon;

namespace PWDiagnosisDeviceStateManager.BusinessObjects   // Do not change
{
    public class Node : Traversable, IPACTwareDescriptor, IPACTwareProjectNodeEvents
    {
        #region Variables
        
        /// <summary>
        /// Set once in the constructor and never replaced. Every property below reads through it,
        /// so values reflect the project node's current data rather than a snapshot.
        /// </summary>
        private IPACTwareProjectNode mProjectNode = null;

        // List of protocols this node responds to
        private ArrayList m_UsedProtocols = null;

        // Event handler for the state machine of the manager
        public delegate void NodeStateChangedHandler(Node n); 
        /// <summary>
        /// This is a public delegate field rather than an event, so the manager assigns its handler
        /// directly. Every raise checks for null first, so a node without a handler stays silent.
        /// </summary>
        public NodeStateChangedHandler NodeStateChanged;

        // State of the node       
        private NodeState mNodeState = NodeState.INACTIVE;
        /// <summary>
        /// Held only for InitialOnlineState; nothing in this class compares it with the live
        /// OnlineState.
        /// </summary>
        private PACTwareEnumNodeOnlineState mInitialOnlineState;

        // True if node is selected through protocol or checkbox
        private bool mSelected = false;

        /// <summary>
        /// Static, so shared across all nodes.
        /// </summary>
        private static int mAddressCalledCount = 0;

        public bool NeedsAutomaticMode;

        /// <summary>
        /// Starts as INACTIVE until the manager assigns another state.
        /// </summary>
        public NodeState NodeState
        {
            get { return mNodeState; }
            set { 
                // Only a real change raises NodeStateChanged, so setting the same state twice
                // causes no refresh.
                if (mNodeState != value){
                    mNodeState = value;
                    if (NodeStateChanged != null) { NodeStateChanged(this); }
                }                    
            }
        }        

        public PACTwareEnumNodeOnlineState InitialOnlineState
        {
            get { return mInitialOnlineState; }
            set { mInitialOnlineState = value; }
        }

        // Icon of DTM
        public System.Drawing.Icon NodeIcon
        {
            // Read from the project node each time; no copy is kept here.
            get { return mProjectNode.Icon; }
        }

        // Get or set select states of a node
        public bool Selected
        {
            get { return mSelected; }
            set 
            {
                // Channel nodes can never be selected; setting them is ignored without error.
                if (Type != PACTwareEnumProjectNodeTyp.ID_CHANNEL)
                {
                    // State changes and selection changes raise the same NodeStateChanged
                    // callback, so the handler cannot tell which one happened.
                    if (mSelected != value)
                    {
                        mSelected = value;

                        if (NodeStateChanged != null) 
                            NodeStateChanged(this);
                    }
                }

            }
        }
        #endregion
        
        #region Constructor        

        // Constructor
        public Node(IPACTwareProjectNode node) : base(node)
        {
            mProjectNode = node;
            // Every Node listens to its own project node so OnOnlineState can raise
            // NodeStateChanged; UnregisterNodeEvents removes this sink.
            node.AddEventSink(this); // add Node as listener to ProjectNode events
        }

        public IPACTwareProjectNode ProjectNode
        {
            get { return mProjectNode; }
        }

        public bool UseCaseSupported(PWID.PACTwareEnumDeviceUseCase useCase)
        {
            // Answered by the project node's catalogue object, not by this node.
            return ProjectNode.CatalogueObject.UseCaseSupported(useCase);
        }
        #endregion

        #region Methods
        public void AddNodeEventSink(IPACTwareProjectNodeEvents sink)
        {
            // Lets other listeners attach to the same project node. This node's own sink
            // registration from the constructor is separate and unaffected.
            mProjectNode.AddEventSink(sink);
        }

        public void RemoveNodeEventSink(IPACTwareProjectNodeEvents sink)
        {
            mProjectNode.RemoveEventSink(sink);
        }

        #region Persistent data
        public string GetPersistentData()
        {
            // This wrapper, not the project node, is passed as the descriptor. SetPersistentData
            // does the same, and its bool result comes straight from the project node.
            return mProjectNode.GetPersistentData(this);
        }

        public bool SetPersistentData(string xmldata)
        {
            return mProjectNode.SetPersistentData(this, xmldata);
        }
        #endregion

        #endregion

        #region Property access

        public override string Name
        {
            // Same value as Tag; both read the project node's tag name.
            get { return mProjectNode.Tagname; }
        }

        #region Diagnosis properties
        public bool IsNodeDeviceDTM
        {
            get
            {
                bool isDeviceDtmNode = false;

                // Only ID_DEVICE counts; channel and other node types return false.
                if (Type == PACTwareEnumProjectNodeTyp.ID_DEVICE)
                {
                        isDeviceDtmNode = true;
                }
                return isDeviceDtmNode;
            }
        }
        
        public DiagnosisStatePriority DiagnosisStatePriority
        {
            get
            { 
                // Recomputed on each read from the current DiagnosisState. A node without
                // diagnosis therefore gets whatever priority the manager gives NOT_SUPPORTED.
                return Manager.GetDiagnosisStatePriority(this.DiagnosisState);
            }
        }

        public string DiagnosisStateText
        {
            get
            {
                string diagStateText = "";

                // Diagnosis is an optional interface on the project node. When it is absent the
                // text stays empty, in line with the defaults of the other diagnosis properties.
                IPACTwareProjectNodeDiagnosis pnDiag = mProjectNode as IPACTwareProjectNodeDiagnosis;
                if (pnDiag != null)
                {
                    diagStateText = pnDiag.StateText;
                }
                return diagStateText;                              
            }
        }
        public PACTwareEnumProjectNodeDiagnosisState DiagnosisState
        {
            get 
            {
                // NOT_SUPPORTED also covers project nodes without the diagnosis interface, so
                // callers cannot tell those apart from nodes that report this state themselves.
                PACTwareEnumProjectNodeDiagnosisState diagState = PACTwareEnumProjectNodeDiagnosisState.NOT_SUPPORTED;
                IPACTwareProjectNodeDiagnosis pnDiag = mProjectNode as IPACTwareProjectNodeDiagnosis;
                if (pnDiag != null)
                {
                    diagState = pnDiag.State;
                }
                return diagState;                
            }
        }

        public System.DateTime DiagnosisTimeStap
        {
            get
            {
                // DateTime.MinValue stands for no timestamp when diagnosis is not available.
                System.DateTime diagTime = System.DateTime.MinValue;
                IPACTwareProjectNodeDiagnosis pnDiag = mProjectNode as IPACTwareProjectNodeDiagnosis;
                if (pnDiag != null)
                {
                    diagTime = pnDiag.TimeStamp;
                }
                return diagTime;                              
            }
        }

        public System.Drawing.Icon DiagnosisStateIcon
        {
            get
            {
                // Null when diagnosis is not available, so code that draws this icon must handle
                // null.
                System.Drawing.Icon diagIcon = null;

                IPACTwareProjectNodeDiagnosis pnDiag = mProjectNode as IPACTwareProjectNodeDiagnosis;
                if (pnDiag != null)
                {
                    diagIcon = pnDiag.Icon;
                }
                return diagIcon;   
            }
        }
        #endregion

        public string ID
        {
            get
            {
                IPACTwareDescriptor d = mProjectNode as IPACTwareDescriptor;
                return d.id;
            }
        }

        public string Tag
        {
            get
            {
                return mProjectNode.Tagname;
            }
        }

        public string Device
        {
            get
            {
                return mProjectNode.Caption;
            }
        }

        public string DeviceType
        {
            get
            {
                return mProjectNode.DeviceName;
            }
        }

        public PACTwareEnumNodeOnlineState OnlineState
        {
            get
            {
                return mProjectNode.OnlineState;
            }
        }

        public IPACTwareProtocolCollection RequiredProtocols
        {
            get
            {
                return mProjectNode.CatalogueObject.RequiredProtocols;
            }
        }

        public IPACTwareProtocolCollection SupportedProtocols
        {
            get
            {
                return mProjectNode.CatalogueObject.SupportedProtocols;
            }
        }
               
        // Returns all protocols a device DTM is responding to
        public ArrayList GetUsedProtocols()
        {
            // The list is cached after the first call. The list built then, even if empty, is
            // returned on every later call, so later changes to parents or protocols are not seen.
            ArrayList usedProtocols = m_UsedProtocols;
            if (usedProtocols == null)
            {
                IPACTwareProjectNode parent = null;
                // Assigned before the search, so a node without parents caches an empty list.
                m_UsedProtocols = new System.Collections.ArrayList();
                usedProtocols = m_UsedProtocols;

                // If the node has a parent
                if (mProjectNode.Parents != null && mProjectNode.Parents.Count > 0)
                {
                    // Required protocols come from this node's catalogue; supported ones come from
                    // the parent chosen below.
                    IPACTwareProtocolCollection reqProts = mProjectNode.CatalogueObject.RequiredProtocols;
                    IPACTwareProtocolCollection protocols = null;
                    string id = string.Empty;
                    // Only the first parent is used when several exist.
                    parent = mProjectNode.Parents.Item(1); // is HOST if devDtm is pasted into PACTware root node
                    
                    // this's not a real hostPC differenziating by PWNodeClassId so we need to go deeper ...
                    if (parent.Typ == PACTwareEnumProjectNodeTyp.ID_CHANNEL)
                    {
                        // Steps past the channel to the channel's first parent, whose catalogue
                        // then supplies the supported protocols.
                        parent = parent.Parents.Item(1);
                    }
                    protocols = parent.CatalogueObject.SupportedProtocols;


                    // These collections are 1-based, so indices run from 1 to Count inclusive. The
                    // result keeps the order of the required list: required {A, B, C} against
                    // supported {C, A} gives [A, C].
                    for (int i = 1; i <= reqProts.Count; i++)
                    {
                        id = reqProts.Item(i).Id;
                        for (int j = 1; j <= protocols.Count; j++)
                        {
                            if (id == protocols.Item(j).Id)
                            {
                                m_UsedProtocols.Add(reqProts.Item(i));
                                // Stops scanning at the first match, so each required entry is
                                // added once even if the parent lists the same id twice.
                                break;
                            }
                        }
                    }

                }
            }

            // Callers receive the cached list itself, so any changes they make to it persist for
            // later calls.
            return usedProtocols;
        }

        public PACTwareEnumProjectNodeTyp Type
        {
            get
            {
                // Live type of the project node; Selected and IsNodeDeviceDTM both depend on it.
                return mProjectNode.Typ;                
            }
        }

        public string Address
        {
            get
            {
                string addr = string.Empty;

                // The address is only available through IPACTwareProjectNode3; project nodes
                // without that interface yield an empty address.
                IPACTwareProjectNode3 dt = mProjectNode as IPACTwareProjectNode3;
                if (dt != null)
                {
                    addr = dt.Address;
                }

                // Turns null into string.Empty, so callers never receive null.
                if (!string.IsNullOrEmpty(addr))
                {
                    return addr;
                }
                else
                {
                    return string.Empty;
                }
            }
        }
        #endregion
        

        #region IPACTwareDescriptor implementation

        public string version
        {
            // Fixed version text reported through IPACTwareDescriptor; it does not come from the
            // wrapped project node.
            get { return "4.1.0.41"; }
        }

        /// <summary>
        /// Reports this wrapper as ID_OTHERS, independent of the wrapped node's own type.
        /// </summary>
        public PWID.PACTwareEnumObjectTyp typ { get { return PWID.PACTwareEnumObjectTyp.ID_OTHERS; } }

        /// <summary>
        /// Descriptor id built from the wrapped project node id; it differs from ID, which is the
        /// bare project node id used for persistence and search.
        /// </summary>
        public string id{get { return "instance of type PWDiagnosisDeviceStateManager.BusinessObjects.Node encapsulating PACTware ProjectNode id: " + ((IPACTwareDescriptor)mProjectNode).id; }}
	
        /// <summary>
        /// The caption, change-state, icon and visibility callbacks do nothing, so those project
        /// node changes raise no NodeStateChanged.
        /// </summary>
        public void OnCaption(IPACTwareDescriptor descriptor, string caption) {}
        public void OnChangeState(IPACTwareDescriptor descriptor, PACTwareEnumNodeChangeState state) {}
        public void OnIcon(IPACTwareDescriptor descriptor, Icon icon) {}
        public void OnOnlineState(IPACTwareDescriptor descriptor, PACTwareEnumNodeOnlineState state) 
        {
            // Events from other project nodes reaching this sink are ignored; only this node's own
            // online change triggers a refresh.
            if (descriptor == this.ProjectNode)
            {
                // The trace entry and exit markers appear only for events from this node's own
                // project node.
                modDebug.TraceIn();
                if (NodeStateChanged != null)
                {
                    NodeStateChanged(this);
                }
                modDebug.TraceOut();
            }
        }
        public void OnVisible(IPACTwareDescriptor descriptor, bool visible) {}
#endregion
    }
}
