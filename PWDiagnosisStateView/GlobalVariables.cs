/*
 * Static language and error-handler references, assigned in AddinBase.Initialise for shared use.
 */
using PWUtil4;

using PWID;


namespace PWDiagnosisStateView
{
    internal sealed class GlobalVariables
    {
        public static clsLanguage MainLanguage;
        public static IPACTwareErrorHandler PWErrorHandler;
    }
}
