Namespace Global.Interop.PWDOSTAHelper40

    ''' <summary>
    ''' Runs a callback on the GUI thread while the calling thread waits.
    ''' </summary>
    Public Interface ISTAHelper
        Function GUIThreadInvoke(ByVal callback As ISTAHelperCallback, ByVal indata As Object, ByVal outdata As Object) As Boolean
    End Interface

    Public Interface _ISTAHelperCallback
        Function DoCallback(ByVal indata As Object, ByRef outdata As Object) As Boolean
    End Interface

    Public Interface ISTAHelperCallback
        Inherits _ISTAHelperCallback
    End Interface

    ''' <summary>
    ''' The GUI thread is the one owning the program's first open form; without one the callback
    ''' runs on the calling thread.
    ''' </summary>
    Public Class clsSTAHelper
        Implements ISTAHelper

        Public Function GUIThreadInvoke(ByVal callback As ISTAHelperCallback, ByVal indata As Object, ByVal outdata As Object) As Boolean Implements ISTAHelper.GUIThreadInvoke
            Dim gui As Form = If(Application.OpenForms.Count > 0, Application.OpenForms(0), Nothing)
            If gui IsNot Nothing AndAlso gui.InvokeRequired Then
                Return CBool(gui.Invoke(New Func(Of Boolean)(Function() callback.DoCallback(indata, outdata))))
            End If
            Return callback.DoCallback(indata, outdata)
        End Function
    End Class
End Namespace
