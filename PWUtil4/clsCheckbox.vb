''' <summary>
''' Maps CheckBox state to and from numeric flags: any nonzero Short checks the box, and reading it
''' returns truepart or falsepart, which are 1 or 0 by default. GetCheckboxObj finds a box by base
''' name plus optional index through clsControl.GetControl, and returns Nothing when no control
''' matches or the match is not a CheckBox.
''' </summary>
Public Class clsCheckbox
    Public Shared Sub SetCheckbox(ByVal chk As System.Windows.Forms.CheckBox, ByVal value As Short)

        chk.Checked = IIf(value <> 0, True, False)

    End Sub

    Public Shared Function GetCheckbox(ByVal chk As System.Windows.Forms.CheckBox, Optional ByVal truepart As Object = 1, Optional ByVal falsepart As Object = 0) As Object
        GetCheckbox = IIf(chk.Checked, truepart, falsepart)
    End Function

    Public Shared Function GetCheckboxObj(ByVal ctrls As System.Windows.Forms.Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As System.Windows.Forms.CheckBox
        Try
            GetCheckboxObj = CType(clsControl.GetControl(ctrls, name, index), System.Windows.Forms.CheckBox)
        Catch ex As Exception
            GetCheckboxObj = Nothing
        End Try
    End Function

End Class
