namespace PWCommon
{
    /// <summary>Diagnosis states ranked by severity (callers compare with &gt;): the higher, the worse.</summary>
    public enum DiagnosisStatePriority
    {
        NotSupported = 0,
        DiagnosisPassive = 1,
        DiagnosisActive = 2,
        MaintenanceRequired = 3,
        OutOfSpecification = 4,
        CheckFunction = 5,
        Failure = 6
    }
}
