' Supplies seven diagnosis status icons as shared properties. Each icon is loaded from an embedded
' .ico resource the first time it is read and then cached in a shared field. The Icon(Type,
' String) constructor looks for the resource in the assembly of the given type, scoped by that
' type's namespace, so the type string and the resource names must match the embedded files. Every
' caller of a property gets the same Icon instance, so disposing it affects all later readers.
Imports System.Drawing

Friend Class clsDiagnosisIconsHelper

    ''' <summary>
    ''' Nothing until the matching property is first read; after that the loaded icon is kept for
    ''' the life of the process.
    ''' </summary>
    Private Shared mFailure As Icon
    Private Shared mCheckFunction As Icon
    Private Shared mMaintenanceRequired As Icon
    Private Shared mNotSupported As Icon
    Private Shared mDiagnosisActive As Icon
    Private Shared mOutOfSpecification As Icon
    Private Shared mDiagnosisPassive As Icon

    Friend Shared ReadOnly Property Failure() As Icon
        Get
            If mFailure Is Nothing Then
                ' Type.GetType resolves the class from a string, so renaming the class or its
                ' namespace means changing all seven of these strings.
                mFailure = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_critic.ico")
            End If
            Return mFailure
        End Get
    End Property

    Friend Shared ReadOnly Property CheckFunction() As Icon
        Get
            If mCheckFunction Is Nothing Then
                mCheckFunction = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_funct.ico")
            End If
            Return mCheckFunction
        End Get
    End Property

    Friend Shared ReadOnly Property MaintenanceRequired() As Icon
        Get
            If mMaintenanceRequired Is Nothing Then
                mMaintenanceRequired = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_maint.ico")
            End If
            Return mMaintenanceRequired
        End Get
    End Property

    Friend Shared ReadOnly Property NotSupported() As Icon
        Get
            If mNotSupported Is Nothing Then
                mNotSupported = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_none.ico")
            End If
            Return mNotSupported
        End Get
    End Property

    Friend Shared ReadOnly Property DiagnosisActive() As Icon
        Get
            If mDiagnosisActive Is Nothing Then
                mDiagnosisActive = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_ok.ico")
            End If
            Return mDiagnosisActive
        End Get
    End Property

    Friend Shared ReadOnly Property OutOfSpecification() As Icon
        Get
            If mOutOfSpecification Is Nothing Then
                mOutOfSpecification = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_out_of_spec.ico")
            End If
            Return mOutOfSpecification
        End Get
    End Property
    Friend Shared ReadOnly Property DiagnosisPassive() As Icon
        Get
            If mDiagnosisPassive Is Nothing Then
                mDiagnosisPassive = New Icon(System.Type.GetType("PWDO_FDT12.clsDiagnosisIconsHelper"), "status_passiv.ico")
            End If
            Return mDiagnosisPassive
        End Get
    End Property

End Class
