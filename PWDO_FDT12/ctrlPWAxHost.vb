''' <summary>
''' Stellt eine Umleitung für ActiveX Controls bereit, die über keine Eigenschaftsseiten verfügen
''' </summary>
''' <remarks></remarks>
Public Class ctrlPWAxHost
    Inherits System.Windows.Forms.AxHost

    ''' <summary>
    ''' Erzeugt eine neue Instanz von <see cref="ctrlPWAxHost" />
    ''' </summary>
    ''' <param name="t">Die <see cref="Type">Datenklasse</see> des ActiveX Controls</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal t As System.Type)
        ' AxHost takes the class id as a string; "D" gives hyphen-grouped hex digits without
        ' braces.
        MyBase.New(t.GUID.ToString("D"))
    End Sub

End Class
