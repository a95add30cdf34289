using PWID;

namespace PWDiagnosisDeviceStateManager
{
    /// <summary>Host services shared by the add-in's classes; filled in AddinBase.Initialise.</summary>
    public static class GlobalVariables
    {
        public static PWUtil4.clsLanguage MainLanguage;
        public static IPACTwareErrorHandler PWErrorHandler;
        public static IPACTwareLog3 PWLogger;
    }
}
