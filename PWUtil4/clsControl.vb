''' <summary>
''' Finds form controls by name, treating a trailing number as an array-style index appended to a
''' base name, and recovers that index from a control's name. GetControl scans only the direct
''' children of the given collection and returns Nothing when no name matches. GetLabelObj wraps it
''' and also yields Nothing when the match is not a Label.
''' </summary>
Public Class clsControl

    ' object form.controls eg "text1", 3
    Public Shared Function GetControl(ByVal ctrls As System.Windows.Forms.Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As Object
        Dim ctrl As System.Windows.Forms.Control

        If index >= 0 Then
            ' Str gives non-negative numbers a leading space, hence Trim$; base name "lbl" with
            ' index 3 searches for "lbl3".
            name = name & Trim$(Str(index))
        End If

        Try
            For Each ctrl In ctrls
                If ctrl.Name = name Then
                    Return ctrl
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function GetControlIndex(ByVal ctrl As System.Windows.Forms.Control) As Long
        Dim cSpot As Long
        Dim cName As String

        GetControlIndex = -1

        cName = ctrl.Name

        ' Walks back from the end while the suffix stays numeric; "Text12" gives 12, while a name
        ' with no trailing digits, or one made only of digits, gives -1.
        For cSpot = cName.Length To 1 Step -1
            If Not IsNumeric(Mid$(cName, cSpot)) Then
                If cSpot < cName.Length Then
                    GetControlIndex = CLng(Mid$(cName, cSpot + 1))
                End If

                Exit For
            End If
        Next

    End Function

    Public Shared Function GetLabelObj(ByVal ctrls As System.Windows.Forms.Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As System.Windows.Forms.Label
        Try
            GetLabelObj = CType(GetControl(ctrls, name, index), System.Windows.Forms.Label)
        Catch ex As Exception
            GetLabelObj = Nothing
        End Try
    End Function

End Class
