Option Strict Off
Option Explicit On

Public Class frmProcessCommunication

    'Declaration for a Data-Callback delegate function
    Public Delegate Sub OnDataReceivedDelegate(ByVal text As String)
    'Field to store callback delegate function
    Private m_Callback As OnDataReceivedDelegate = Nothing

    'Windows-Constants for Message
    Private Const WM_COPYDATA As Integer = &H4A

    'API-Function to release COPYDATASTRUCT-Structure pointer
    Private Declare Function LocalFree Lib "kernel32.dll" Alias "LocalFree" (ByVal p As IntPtr) As IntPtr

    ''' <summary>
    ''' Field order and types must match the Win32 COPYDATASTRUCT, because the sender's block is
    ''' copied field by field.
    ''' </summary>
    Private Structure CopyDataStruct
        Implements System.IDisposable

        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr

        Public Sub Dispose() Implements System.IDisposable.Dispose
            'Release memory for pointer
            If Me.lpData <> IntPtr.Zero Then
                'Release unmanaged pointer
                LocalFree(Me.lpData)
                Me.lpData = IntPtr.Zero
            End If

        End Sub

    End Structure

    'Private constructor to avoid automatic creation
    Private Sub New()
        InitializeComponent()
    End Sub

    'Constructor with callback function
    Public Sub New(ByVal callback As OnDataReceivedDelegate)
        InitializeComponent()
        m_Callback = callback
    End Sub

    'WndProc is called by Windows if a process message for this window should be processed
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim CopyData As CopyDataStruct
        Dim Text As String

        Select Case m.Msg
            Case WM_COPYDATA
                ' Without a callback the message is swallowed and not passed to the base class.
                If Not m_Callback Is Nothing Then
                    'Get Text
                    CopyData = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(CopyDataStruct)), CopyDataStruct)
                    'Get text which is contained in lpData
                    Text = Runtime.InteropServices.Marshal.PtrToStringUni(CopyData.lpData)
                    'Start Callback-Function
                    m_Callback.BeginInvoke(Text, Nothing, Nothing)
                End If

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
