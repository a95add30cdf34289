Namespace Resources
    ''' <summary>
    ''' Writes named values (String, Date, Boolean, numbers, Icon, Byte()) as a ResX document to a
    ''' stream, headed by the data type and version; PWDataReader reads them back.
    ''' </summary>
    Public Class PWDataWriter
        Implements IDisposable

        Friend Const CHEADER As String = "PWDataHeader"
        Friend Const CVERSION As String = "PWDataVersion"
        Private m_Writer As System.Resources.ResXResourceWriter

        Public Sub New(ByVal stream As System.IO.Stream, ByVal header As String, ByVal version As String)
            m_Writer = New System.Resources.ResXResourceWriter(stream)
            m_Writer.AddResource(CHEADER, header)
            m_Writer.AddResource(CVERSION, version)
        End Sub

        Public Sub AddData(ByVal name As String, ByVal value As Object)
            m_Writer.AddResource(name, value)
        End Sub

        Public Sub Close()
            If m_Writer Is Nothing Then Exit Sub
            m_Writer.Close()
            m_Writer = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
