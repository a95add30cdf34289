/*
 * Shared static handles; Log's static constructor sets PWStandardFunctionality, and Log.Write
 * reports its own write failures through PWLog3.
 */
using PWID;

namespace PWDiagnosisScanComponent
{
    /// <summary>
    /// gathers static variables
    /// </summary>
    sealed class GlobalVariables
    {
        public static IPACTwareErrorHandler PWErrorHandler;
        public static PWUtil4.clsPACTware PWStandardFunctionality;
        public static IPACTwareLog3 PWLog3;
    }
}
