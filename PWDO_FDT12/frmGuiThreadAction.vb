' Runs a delegate on the thread that owns this form, either queued through BeginInvoke or blocking
' through Invoke, and passes the argument array only when one is given.
Option Strict On
Option Explicit On

Imports System.ComponentModel


Public Class frmGuiThreadAction

    Public Function GuiThreadBeginInvoke(ByVal dlgt As System.Delegate, ByVal args() As Object) As System.IAsyncResult
        Dim RetVal As System.IAsyncResult = Nothing

        ' A Nothing array selects the overload without arguments, which suits a delegate with no
        ' parameters.
        If args Is Nothing Then
            RetVal = Me.BeginInvoke(dlgt)
        Else
            RetVal = Me.BeginInvoke(dlgt, args)
        End If

        Return RetVal
    End Function

    Public Function GuiThreadInvoke(ByVal dlgt As System.Delegate, ByVal args() As Object) As Object
        Dim RetVal As Object = Nothing

        If args Is Nothing Then
            RetVal = Me.Invoke(dlgt)
        Else
            RetVal = Me.Invoke(dlgt, args)
        End If

        Return RetVal
    End Function

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows-Formular-Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
