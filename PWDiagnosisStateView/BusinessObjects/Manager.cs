/*
 * Gives the add-in access to the host kernel's diagnosis data and exposes its current-state and
 * history tables as C1DataView objects, which the constructor fetches once.
 */
using PWUtil4;
using PWID;
using C1.Win.C1FlexGrid;
using C1.Data;

namespace PWDiagnosisStateView.BusinessObjects
{
    public class Manager
    {
        #region --==## D E C L A R A T I O N ##==--

        #region OBJECTS ...

        private IPACTwareDiagnosisData mDiagnosisData;
        private C1DataView mCurrentStateDataView;
        private C1DataView mHistoryStateDataView;
        #endregion

        #endregion


        #region --==## C O N S T R U C T O R ##==--

        /// <summary>
        /// The kernel is cast with 'as', so a kernel without IPACTwareDiagnosis leaves diag null
        /// and the next line throws NullReferenceException. The views are also cast with 'as', so a
        /// view of another type becomes null. The properties return the references captured here
        /// and do not read mDiagnosisData again.
        /// </summary>
        public Manager(IPACTwareKernel pwbo)
        {
            modDebug.TraceIn();
            IPACTwareDiagnosis diag = (pwbo as IPACTwareDiagnosis);
            mDiagnosisData = diag.PWDiagnosisData;
            mCurrentStateDataView = mDiagnosisData.CurrentStateDataView as C1DataView;
            mHistoryStateDataView = mDiagnosisData.HistoryStateDataView as C1DataView;
            modDebug.TraceOut();
        }

		#endregion

        #region --==## P R O P E R T I E S ##==--

        /// <summary>
        ///  -> DATA OBJECTS ---
        /// </summary>
        public C1DataView HistoryStateDataView
        {
            get { return mHistoryStateDataView; }
        }
        public C1DataView CurrentStateDataView
        {
            get { return mCurrentStateDataView; }
        }
        public IPACTwareDiagnosisData DiagnosisData
        {
            get { return mDiagnosisData; }
        }

        #endregion

	}


}
