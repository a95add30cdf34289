/*
 * Base element of the device tree that holds a display name and an ordered list of child nodes.
 * Children come either from a list of project nodes placed under a synthetic "HOST PC" root, or
 * from a project node's children that support diagnosis or are channels. Childs returns a fresh
 * array on every read, so editing that array leaves the tree unchanged, while assigning to it
 * replaces all children. The non-generic comparison orders by Name and the generic one by
 * SortIndex.
 */
using System.Collections;
using System;

using PWID;

namespace PWDiagnosisDeviceStateManager.BusinessObjects   // Do not change
{
    public class Traversable : IComparable, IComparable<Traversable>
    {      
        // List for child objects
        ArrayList mChilds = new ArrayList();

        /// <summary>
        /// Name given to the artificial root that groups top-level devices.
        /// </summary>
        public static readonly string HOST_PC_NAME = "HOST PC";
        
        /// <summary>
        /// Returns a new array each time and never null; an empty tree gives a zero-length array.
        /// </summary>
        public Traversable[] Childs { 
            get { 
                return (Traversable[])mChilds.ToArray(typeof(Traversable)); 
            }
            // Assigning null leaves the node with no children.
            set { 
                mChilds.Clear();
                if (value != null) {
                    foreach (Traversable child in value)
                    {
                        mChilds.Add(child);
                    }
                }
            }
        }

        private string mName = null;

        public virtual string Name { get { return mName; } }

        // constructor for artificial host pc node
        public Traversable(ArrayList childs)
        {
            // Every entry in childs must be an IPACTwareProjectNode, because the foreach casts
            // each one.
            mName = HOST_PC_NAME;

            if (childs != null && childs.Count > 0)
            {
                mChilds.Clear();
                foreach (IPACTwareProjectNode projectNode in childs)
                {
                    mChilds.Add(new Node(projectNode));
                }
            }
        }

        // constructor for all other nodes
        public Traversable(IPACTwareProjectNode pn)
        {
            if (pn != null)
            {
                // A null pn leaves the name null.
                mName = pn.Tagname;
            }
            InitChilds(pn);
        }

        private bool mIsCurrentlyScanned = false;
        public bool IsCurrentlyScanned 
        {
            get { return mIsCurrentlyScanned; }
            // Every assignment writes a debug log entry, even when the value does not change.
            set 
            {
                mIsCurrentlyScanned = value;
                string logMessage = string.Format("Property IsCurrentlyScanned set to '{0}' for DSM node '{1}'.", value, mName);
                GlobalVariables.PWLogger.Add(null, null, PACTwareEnumLogTyp.ID_LOG_DEBUG, logMessage); 
            }
        }

        /// <summary>
        /// Not set by the constructors, so it stays 0 until assigned, and then all nodes compare as
        /// equal under the generic CompareTo.
        /// </summary>
        public int SortIndex { get;  set; }

        #region Helper functions
        /// <summary>
        /// Throws on a null pn even though the constructor allows it for the name. Only children
        /// with diagnosis support or of channel type are kept; indexing is 1-based.
        /// </summary>
        private void InitChilds(IPACTwareProjectNode pn)
        {
            mChilds.Clear();
            if (pn.Childs != null && pn.Childs.Count > 0)
            {
                int count = pn.Childs.Count;
                for (int i = 1; i <= count; i++)
                {
                    IPACTwareProjectNode child = pn.Childs.Item(i);
                    if (child is IPACTwareProjectNodeDiagnosis || child.Typ == PACTwareEnumProjectNodeTyp.ID_CHANNEL)
                    {
                        mChilds.Add(new Node(child));
                    }
                }
            }
        }
        #endregion

        #region IComparable Members

        /// <summary>
        /// Objects that are not Traversable compare as equal (0).
        /// </summary>
        public int CompareTo(object obj)
        {
            // Sorting by name
            Traversable node = obj as Traversable;
            if (node != null)
            {
                return this.Name.CompareTo(node.Name);
            }
            else
            {               
                return 0;
            }

        }

        /// <summary>
        /// Used by List&lt;Traversable&gt;.Sort, so sorted lists follow SortIndex rather than Name.
        /// </summary>
        public int CompareTo(Traversable other)
        {
            return this.SortIndex.CompareTo(other.SortIndex);
        }

        #endregion
    }
}
