using System;
using System.Text;
using PWUtil4;
using PWID;

namespace PWDiagnosisScanManager
{
    class modMessage
    {
        internal const int MSG_UNKNOWN_ERROR = 1000;
        public static string GetMessage(clsLanguage language, int id)
        {
            string mTmp = "";
            // An empty result means no translation was found, so the built-in English text is
            // used.
            mTmp = language.GetString("PWDiagnosisScanManager", id.ToString(), "");

            if (mTmp == "")
            {
                switch (id)
                {
                    case MSG_UNKNOWN_ERROR:
                        mTmp = "An unknown error occurred while trying to read device state! Please try again.";
                        break;
                }

                // Ids with neither a translation nor a fallback still give readable text.
                if (mTmp == "")
                    mTmp = "Unknown message id " + id.ToString();
            }
            return mTmp;
        }

        /// <summary>
        /// Fills fstr into the message before formatting, then shows it through the kernel with no
        /// owner window.
        /// </summary>
        public static PACTwareEnumMessageReturn ShowMessage(clsLanguage mlanguage, IPACTwareUIKernel kernel, Int32 id, PACTwareEnumMessageTypes buttons, string fstr)
        {
            string mTitle;
            string mMsg;

            mTitle = mlanguage.GetString("frmMessage", "frmMessage", "PACTware");
            mMsg = GetMessage(mlanguage, id);
            mMsg = clsStringUtil.FillString(mMsg, fstr);
            mMsg = clsStringUtil.FormatString(mMsg);
            return kernel.ShowMessageBox(null, mMsg, mTitle, buttons);
        }
    }

    /// <summary>
    /// Timer that carries the node it waits for, so the Elapsed handler knows which device did not
    /// answer.
    /// </summary>
    class ResponseWaitTimer : System.Timers.Timer
    { 
        private IPACTwareProjectNodeDiagnosis mNode; 

        internal ResponseWaitTimer(IPACTwareProjectNodeDiagnosis node)
        {            
            mNode = node;
        }

        public IPACTwareProjectNodeDiagnosis Node
        {            
            get { return mNode; }
        }
    }

}
