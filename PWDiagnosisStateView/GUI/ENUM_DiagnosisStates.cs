using S = PWID.PACTwareEnumProjectNodeDiagnosisState;

namespace PWDiagnosisStateView.GUI
{
    /// <summary>Diagnosis states as stored in the Status column (the kernel's state values); the decimal values key the status images.</summary>
    public enum ENUM_DiagnosisStates : ushort
    {
        Active_0x0 = S.DIAGNOSIS_ACTIVE, MainReq_0x1 = S.MAINTENANCE_REQUIRED, Failure_0x3 = S.FAILURE, OutOfSpec_0x4 = S.OUT_OF_SPECIFICATION,
        CheckFunction_0x7 = S.CHECK_FUNCTION, Passive_0xFE = S.DIAGNOSIS_PASSIVE, NotSuppOrNoData = S.NOT_SUPPORTED
    }
}
