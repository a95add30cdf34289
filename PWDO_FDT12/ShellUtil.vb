Option Explicit On 
Module ShellUtil

    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_SHOWMAXIMIZED As Integer = 3
    Private Const SW_SHOWDEFAULT As Integer = 10

    Private Declare Function GetDesktopWindow Lib "user32" () As Integer

    ''' <summary>
    ''' This is the ANSI entry point, so file names with characters outside the system code page
    ''' cannot be passed through it.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Private Const SE_ERR_NOASSOC As Integer = 31

    Public Sub Execute(ByVal app As String, ByVal mime As String, ByVal file As String)
        On Error GoTo ErrorHandler

        If app <> "" Then
            Call Shell(app & " " & file, SW_SHOWNORMAL)
        ElseIf System.Environment.OSVersion.Platform = PlatformID.Unix Then
            ' Here the desktop's opener picks the program for the file.
            Call Process.Start("xdg-open", """" & file & """")
        Else
            Call Process.Start(file)
        End If
        Exit Sub

ErrorHandler:
        ' Its two %s receive the file and the error, joined with "|",
        ' e.g. "a.pdf|53 - File not found".
        Call modMessage.ShowMessage(MSG_FDT_DOCOPEN_ERR, , , file & "|" & Trim(Str(Err.Number)) & " - " & Err.Description)
    End Sub

    Public Sub RunShellExecute(ByRef sFile As Object, Optional ByRef sTopic As String = "Open", Optional ByRef sParams As Object = Nothing, Optional ByRef sDirectory As Object = Nothing, Optional ByRef nShowCmd As Integer = SW_SHOWMAXIMIZED)

        Dim hwnd As Integer

        Dim lResult As Integer

        hwnd = GetDesktopWindow()

        'Term over to the Windows shell.

        lResult = ShellExecute(hwnd, sTopic, sFile, sParams, sDirectory, nShowCmd)

        ' ShellExecute returns 32 or less on failure. Only 31, meaning no association, is acted
        ' on; other failures pass silently.
        If lResult = SE_ERR_NOASSOC Then

            'There is no application associated with the

            'given file name extension. Use ShellExecute's

            'OpenAs_RunDLL to display the

            'Open With... dialog.

            Call Shell("rundll32.exe shell32.dll,OpenAs_RunDLL " + sFile, SW_SHOWNORMAL)
        End If
    End Sub

End Module
