using System;
using PWID;

namespace PWDiagnosisScanManager
{
    // Members of ScanManager the other files call or the interfaces ask for.
    public partial class ScanManager
    {
        // The kernel holds the diagnosis data object itself (010 clsPWBO.PWDiagnosisData).
        IPACTwareDiagnosisData IPACTwareDiagnosis.PWDiagnosisData { get { return null; } }

        bool IPACTwareDiagnosis.StartDiagnosisUpdate(IPACTwareProjectNode[] nodes, bool cyclicUpdate, int minCycleTime)
        {
            return ((IPACTwareDiagnosis)this).StartDiagnosisUpdate(new NodeArray(nodes), cyclicUpdate, minCycleTime);
        }

        /// <summary>
        /// Takes the given node offline; OnDisconnectNode goes on with the rest of mNodesToDisconnect.
        /// The request runs on the GUI thread after the current call, so the scan has ended (and no
        /// longer vetoes disconnects) when the project asks DisconnectNodeValid.
        /// </summary>
        private bool Disconnect(IPACTwareProjectNode projectNode)
        {
            if (projectNode == null)
                return false;
            mCurrentDisconnectingNode = projectNode;
            mNodesToDisconnect.Remove(projectNode);
            mPWGuiThreadInvoker.BeginInvoke(new DisconnectDelegate(mPWBO.Project().DisconnectNode),
                                            new object[] { ((IPACTwareDescriptor)projectNode).id });
            return true;
        }

        private class NodeArray : IPACTwareProjectNodeCollection
        {
            private readonly IPACTwareProjectNode[] mNodes;
            public NodeArray(IPACTwareProjectNode[] nodes) { mNodes = nodes ?? new IPACTwareProjectNode[0]; }
            public int Count { get { return mNodes.Length; } }
            public IPACTwareProjectNode Item(object index) { return mNodes[Convert.ToInt32(index) - 1]; }
        }
    }
}
