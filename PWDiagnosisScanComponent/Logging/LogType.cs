/*
 * Entry kinds that Log.Write prints by name after each timestamp.
 */
namespace PWDiagnosisScanComponent.Logging
{
    public enum LogType
    {
        NONE,
        INFO,
        REQUEST,
        RESPONSE,
        ERROR,
        EXCEPTION,
    }
}
