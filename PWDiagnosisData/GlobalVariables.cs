using PWID;

namespace PWDiagnosisData
{
    /// <summary>
    /// Creates a sealed object containing static references to various client interfaces
    /// </summary>
    sealed class GlobalVariables
    {
        /// <summary>
        /// Set by PWDiagnosisData.Initialize; stays null until then or if the kernel does not
        /// implement the error handler interface, and every catch block here calls it without a
        /// null check.
        /// </summary>
        public static IPACTwareErrorHandler PWErrorHandler = null;
    }
}
