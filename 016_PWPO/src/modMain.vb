Imports System.Reflection

''' <summary>
''' Start of the program: registry settings, main form (the UI kernel), kernel, add-ins.
''' </summary>
Module modMain
    Friend ReadOnly REG As String = New clsPACTware().LocalMachineRegistryPath
    Friend Const PWPATH As String = "$(PACTwarePath)"

    ''' <summary>Name of the value under the program's HKLM key that holds the program parameters (XML).</summary>
    Friend Const PROGRAM_PARAMETER_VALUE_NAME As String = "ProgramParameter"

    ''' <summary>
    ''' The program parameters a new installation starts with: error dialogs on, diagnosis scan timeout
    ''' 15000 ms, no DTM memory management, catalogue scan inside the program.
    ''' </summary>
    Private Const DEFAULT_PROGRAM_PARAMETER As String = "<PACTware xmlns=""urn:pwpo-parameter""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""1""/>" &
        "<DiagnosisScanTimeout diagnosisScanTimeout=""15000""/><UseDTMMemoryManagement useDTMMemoryManagement=""0""/>" &
        "<UseExternalCatalogScanner useExternalCatalogScanner=""0""/></Parameters></PACTware>"

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(s, e) MessageBox.Show(e.Exception.ToString(), e.Exception.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Seed()
        ' Started by the device object's external catalogue scan: scan and report to the window named, then end.
        Dim a = Environment.GetCommandLineArgs(), scan = a.FirstOrDefault(Function(s) s.StartsWith("-CATALOGSCAN="))
        If scan IsNot Nothing Then
            LoadObj("PWDO\{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}", GetType(IPACTwareDevice)).CatalogScan(CLng(Mid(scan, 14)), Mid(If(a.FirstOrDefault(Function(s) s.StartsWith("-LASTPROGID=")), "-LASTPROGID="), 13))
            Return
        End If
        Dim f As New frmMain, h As IntPtr = f.Handle
        f.k = New PWBO.clsPWBO()
        If Not CType(f.k, IPACTwareKernelInt).Initialise(f) Then
            f.Dispose()
            Return
        End If
        f.Start()
        Application.Run(f)
    End Sub

    ''' <summary>Writes the HKLM values the kernel and the parts read, where they are missing.</summary>
    Private Sub Seed()
        Put("", "PATH", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar)
        For Each s In {"PWDB|PWDB", "PWUA|PWUA", "PWDiagnosisData|PWDiagnosisData", "PWDO\{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}|PWDO_FDT12",
                       "PWADDIN\{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}|PWErrorMsg", "PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}|PWDiagnosisDeviceStateManager",
                       "PWADDIN\{C8AC2041-0BCB-4268-84CE-E226F7734521}|PWDiagnosisStateView"}
            Put(Split(s, "|")(0), "PATH", PWPATH & Split(s, "|")(1) & ".dll")
        Next
        ' Roles start without a password (SHA-256 of ""); the user administration checks the hashes.
        For Each role In {"Observer", "Operator", "Maintenance", "Planning", "Administrator"}
            Put("PWUA", role, "E3B0C44298FC1C149AFBF4C8996FB92427AE41E4649B934CA495991B7852B855")
        Next
        For Each s In {"Fdt|FDTTYPE|FDT_1_2_1", "Hart|PROT|036D1498-387B-11D4-86E1-00E0987270B9", "Profibus|PROT|036D1499-387B-11D4-86E1-00E0987270B9"}
            Dim v() As String = Split(s, "|"), key As String = "DiagnosisScan\" & v(0)
            Put(key, "Path", PWPATH & "PWDiagnosisScanComponent.dll")
            Put(key, "Object", "DiagnosisScanComponent" & v(0))
            Put(key & "\Supported", v(1), v(2))
        Next
        Put("", PROGRAM_PARAMETER_VALUE_NAME, DEFAULT_PROGRAM_PARAMETER)
    End Sub

    Private Sub Put(key As String, name As String, value As String)
        Try
            Using r = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(REG & key)
                If r.GetValue(name) Is Nothing Then r.SetValue(name, value)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an object the way the kernel does: assembly from the key's PATH, class from OBJECT
    ''' ("[Namespace.]Class"), else the first class implementing t.
    ''' </summary>
    Friend Function LoadObj(key As String, t As Type) As Object
        Try
            Dim r = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG & key)
            Dim asm = Assembly.LoadFrom(Replace(CStr(r.GetValue("PATH", "")), PWPATH, AppPath()))
            Dim o As String = CStr(r.GetValue("OBJECT", ""))
            If o <> "" Then Return asm.CreateInstance(If(InStr(o, ".") = 0, asm.GetName.Name & "." & o, o))
            For Each x In asm.GetTypes()
                If x.IsClass AndAlso Not x.IsAbstract AndAlso t.IsAssignableFrom(x) Then Return Activator.CreateInstance(x)
            Next
        Catch ex As Exception
            Console.Error.WriteLine(key & ": " & ex.ToString())
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the program parameters (XML) from the program's HKLM key, where the first start seeds them
    ''' and a user or an installer changes them; the defaults when the value cannot be read.
    ''' </summary>
    ''' <returns>The program parameters as the parts read them.</returns>
    Friend Function ReadProgramParameter() As String
        Dim RetVal As String = DEFAULT_PROGRAM_PARAMETER

        Try
            Using ProgramKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG)
                If Not ProgramKey Is Nothing Then
                    RetVal = CStr(ProgramKey.GetValue(PROGRAM_PARAMETER_VALUE_NAME, DEFAULT_PROGRAM_PARAMETER))
                End If
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try

        Return RetVal
    End Function

    Friend Function AppPath() As String
        Return CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG).GetValue("PATH", ""))
    End Function

    Friend Function NewId() As String
        Return "{" & Guid.NewGuid().ToString().ToUpper() & "}"
    End Function

    Friend Function IdOf(o As Object) As String
        Return CType(o, IPACTwareDescriptor).id
    End Function
End Module
