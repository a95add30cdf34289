' Base class for disposable types: derived classes override Dispose(Boolean), which the public
' Dispose calls at most once, and return True to have finalization suppressed.
Imports System.Threading

Public MustInherit Class clsBase
    Implements IDisposable

    Private m_Disposed As Integer = 0

    Public Sub New()
    End Sub

    Protected Overridable Overloads Function Dispose(ByVal disposing As Boolean) As Boolean
        Return True
    End Function

#Region "IDisposable Support"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Interlocked.Exchange returns the previous flag, so when callers race only the first one
        ' sees 0 and runs the cleanup.
        If Interlocked.Exchange(m_Disposed, 1) = 0 Then
            If Me.Dispose(True) Then GC.SuppressFinalize(Me)
        End If
    End Sub

    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return (m_Disposed <> 0)
        End Get
    End Property
#End Region


End Class
