/*
 * Declares an empty data manager class with only a constructor.
 */
namespace PWDiagnosisStateView.BusinessObjects
{
    public class DataManager
    {
        public DataManager()
        {
        }
    }
}
