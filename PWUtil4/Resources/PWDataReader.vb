Namespace Resources
    ''' <summary>
    ''' Reads the named values that PWDataWriter wrote. Data that is no ResX document reads as
    ''' invalid, with no values.
    ''' </summary>
    Public Class PWDataReader
        Implements IDisposable

        Private m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private m_Valid As Boolean

        ''' <param name="stream">The ResX data, read at once.</param>
        ''' <param name="keepStream">True leaves the stream open for its owner (a Using block);
        ''' False closes it once read.</param>
        Public Sub New(ByVal stream As System.IO.Stream, Optional ByVal keepStream As Boolean = False)
            Try
                Using reader As New System.Resources.ResXResourceReader(New System.IO.StreamReader(stream))
                    For Each entry As System.Collections.DictionaryEntry In reader
                        m_Values(CStr(entry.Key)) = entry.Value
                    Next
                End Using
                m_Valid = m_Values.ContainsKey(PWDataWriter.CHEADER)
            Catch ex As Exception
                m_Valid = False
            End Try
            If Not keepStream Then stream.Close()
        End Sub

        Public Function IsValid() As Boolean
            Return m_Valid
        End Function

        ''' <summary>Sets value to the named entry, or to defvalue if it is missing; True if found.
        ''' asInteger reads a stored enum or number as Integer.</summary>
        Public Function GetValue(ByVal name As String, ByRef value As Object, Optional ByVal defvalue As Object = Nothing, Optional ByVal asInteger As Boolean = False) As Boolean
            If m_Values.TryGetValue(name, value) Then
                If asInteger AndAlso value IsNot Nothing Then value = CInt(value)
                Return True
            End If
            value = defvalue
            Return False
        End Function

        ''' <summary>Typed forms of GetValue for callers with Option Strict On.</summary>
        Public Function GetValue(ByVal name As String, ByRef value As String, Optional ByVal defvalue As String = Nothing) As Boolean
            Dim storedValue As Object = Nothing
            GetValue = GetValue(name, storedValue, defvalue)
            value = CStr(storedValue)
        End Function

        Public Function GetValue(ByVal name As String, ByRef value As Date, Optional ByVal defvalue As Date = Nothing) As Boolean
            Dim storedValue As Object = Nothing
            GetValue = GetValue(name, storedValue, defvalue)
            value = CDate(storedValue)
        End Function

        Public Function GetValue(ByVal name As String, ByRef value As Boolean, Optional ByVal defvalue As Boolean = False) As Boolean
            Dim storedValue As Object = Nothing
            GetValue = GetValue(name, storedValue, defvalue)
            value = CBool(storedValue)
        End Function

        Public Sub Close()
            m_Values.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
