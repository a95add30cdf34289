/*
 * Turns numeric message ids into text through the language object, falls back to built-in English,
 * and shows the result in the UI kernel's message box. It also defines a timer subclass that
 * carries the diagnosis node it was created for.
 */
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
            string message = "";
            // Looks up the key in the "PWDiagnosisScanManager" section; an empty default marks the
            // id as missing.
            message = language.GetString("PWDiagnosisScanManager", id.ToString(), "");

            // The result is never empty: a known id gets its English text, and any other id gets a
            // placeholder, so id 42 gives "Unknown message id 42".
            if (message == "")
            {
                switch (id)
                {
                    case MSG_UNKNOWN_ERROR:
                        message = "An unknown error occurred while trying to read device state! Please try again.";
                        break;
                }

                if (message == "")
                    message = "Unknown message id " + id.ToString();
            }
            return message;
        }

        public static PACTwareEnumMessageReturn ShowMessage(clsLanguage mlanguage, IPACTwareUIKernel kernel, Int32 id, PACTwareEnumMessageTypes buttons, string fstr)
        {
            string title;
            string message;

            // The title falls back to "PACTware" when there is no translation.
            title = mlanguage.GetString("frmMessage", "frmMessage", "PACTware");
            message = GetMessage(mlanguage, id);
            // fstr is filled in before formatting, and the method returns the button the user
            // chose.
            message = clsStringUtil.FillString(message, fstr);
            message = clsStringUtil.FormatString(message);
            return kernel.ShowMessageBox(null, message, title, buttons);
        }
    }

    /// <summary>
    /// An Elapsed handler receives the timer as sender and can cast it to this type to read Node.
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
