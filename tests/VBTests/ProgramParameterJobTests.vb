Imports Microsoft.Win32
Imports PWID
Imports Xunit

''' <summary>The program parameters as a user or an installer sets them: in the registry, read by the frame at its start.</summary>
<Collection("PWUtil4 globals")>
Public Class ProgramParameterJobTests
    Inherits ProgramHarness

    ''' <summary>Error dialogs turned off in the registry before the program starts.</summary>
    Protected Overrides Sub Install()
        PWUtil4.clsRegistry.SetRegValue(Registry.LocalMachine, REG, "", "ProgramParameter",
                                        "<PACTware xmlns=""urn:pwpo-parameter""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""0""/></Parameters></PACTware>")
    End Sub

    <Fact>
    Public Sub RegistryParameterWithoutErrorDialogsKeepsAReportedErrorOutOfSight()
        Run(Sub() CType(K, IPACTwareErrorHandler).Add(F, "Device failure")) ' Run fails on any dialog shown
    End Sub
End Class
