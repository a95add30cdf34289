namespace PWDiagnosisStateView.GUI
{
    /// <summary>Filter choices of one diagnosis grid, kept by the add-in while the view is closed and restored when it opens again.</summary>
    public class FilterSettings
    {
        public string DeviceName;
        public bool ShowLastState, DateTimePickerFromChecked, DateTimePickerToChecked;
        public bool StateActiveChecked, StatePassiveChecked, StateCheckFunctionChecked, StateOutOfSpecChecked, StateMaintenanceChecked, StateFailureChecked, StateNotSupportedChecked;
    }
}
