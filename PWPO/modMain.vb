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
        Dim catalogScanWindow As String
        Dim lastProgId As String
        Dim mainForm As frmMain
        Dim mainHandle As IntPtr

        Application.EnableVisualStyles()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        SeedRegistry()
        ' Started by the device object's external catalogue scan: scan and report to the window named, then end.
        catalogScanWindow = GetArgumentValue("-CATALOGSCAN=")
        If catalogScanWindow IsNot Nothing Then
            lastProgId = GetArgumentValue("-LASTPROGID=")
            If lastProgId Is Nothing Then lastProgId = ""
            LoadObject("PWDO\{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}", GetType(IPACTwareDevice)).CatalogScan(CLng(catalogScanWindow), lastProgId)
            Return
        End If
        mainForm = New frmMain()
        ' The main window's handle exists before the kernel starts: the parts invoke on it from the start.
        mainHandle = mainForm.Handle
        mainForm.Kernel = New PWBO.clsPWBO()
        If Not CType(mainForm.Kernel, IPACTwareKernelInt).Initialise(mainForm) Then
            mainForm.Dispose()
            Return
        End If
        mainForm.Start()
        Application.Run(mainForm)
    End Sub

    ''' <summary>An exception no handler caught on the window thread: shown in a message box, the program goes on.</summary>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        MessageBox.Show(e.Exception.ToString(), e.Exception.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>The rest of the program argument that starts with prefix (compared as comparison says); Nothing when there is none.</summary>
    Friend Function GetArgumentValue(ByVal prefix As String, Optional ByVal comparison As StringComparison = StringComparison.CurrentCulture) As String
        For Each argument As String In Environment.GetCommandLineArgs()
            If argument.StartsWith(prefix, comparison) Then Return Mid(argument, Len(prefix) + 1)
        Next
        Return Nothing
    End Function

    ''' <summary>Writes the HKLM values the kernel and the parts read, where they are missing.</summary>
    Private Sub SeedRegistry()
        Dim entryParts() As String
        Dim scanKey As String

        PutRegistryValue("", "PATH", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar)
        ' key|assembly of the parts that the kernel and the frame load
        For Each entry As String In {"PWDB|PWDB", "PWUA|PWUA", "PWDiagnosisData|PWDiagnosisData", "PWDO\{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}|PWDO_FDT12",
                                     "PWADDIN\{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}|PWErrorMsg", "PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}|PWDiagnosisDeviceStateManager",
                                     "PWADDIN\{C8AC2041-0BCB-4268-84CE-E226F7734521}|PWDiagnosisStateView"}
            entryParts = Split(entry, "|")
            PutRegistryValue(entryParts(0), "PATH", PWPATH & entryParts(1) & ".dll")
        Next
        ' Roles start without a password (SHA-256 of ""); the user administration checks the hashes.
        For Each role As String In {"Observer", "Operator", "Maintenance", "Planning", "Administrator"}
            PutRegistryValue("PWUA", role, "E3B0C44298FC1C149AFBF4C8996FB92427AE41E4649B934CA495991B7852B855")
        Next
        ' scan component|name of the supported value|supported value
        For Each entry As String In {"Fdt|FDTTYPE|FDT_1_2_1", "Hart|PROT|036D1498-387B-11D4-86E1-00E0987270B9", "Profibus|PROT|036D1499-387B-11D4-86E1-00E0987270B9"}
            entryParts = Split(entry, "|")
            scanKey = "DiagnosisScan\" & entryParts(0)
            PutRegistryValue(scanKey, "Path", PWPATH & "PWDiagnosisScanComponent.dll")
            PutRegistryValue(scanKey, "Object", "DiagnosisScanComponent" & entryParts(0))
            PutRegistryValue(scanKey & "\Supported", entryParts(1), entryParts(2))
        Next
        PutRegistryValue("", PROGRAM_PARAMETER_VALUE_NAME, DEFAULT_PROGRAM_PARAMETER)
    End Sub

    ''' <summary>Sets the value below the program's HKLM key unless it is there already.</summary>
    Private Sub PutRegistryValue(ByVal key As String, ByVal name As String, ByVal value As String)
        Try
            Using registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(REG & key)
                If registryKey.GetValue(name) Is Nothing Then registryKey.SetValue(name, value)
            End Using
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an object the way the kernel does: assembly from the key's PATH, class from OBJECT
    ''' ("[Namespace.]Class"), else the first class implementing interfaceType.
    ''' </summary>
    Friend Function LoadObject(ByVal key As String, ByVal interfaceType As Type) As Object
        Dim objectKey As Microsoft.Win32.RegistryKey
        Dim objectAssembly As Assembly
        Dim objectName As String

        Try
            objectKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG & key)
            objectAssembly = Assembly.LoadFrom(Replace(CStr(objectKey.GetValue("PATH", "")), PWPATH, GetApplicationPath()))
            objectName = CStr(objectKey.GetValue("OBJECT", ""))
            objectKey.Close()
            If objectName <> "" Then
                If InStr(objectName, ".") = 0 Then objectName = objectAssembly.GetName.Name & "." & objectName
                Return objectAssembly.CreateInstance(objectName)
            End If
            For Each objectType As Type In objectAssembly.GetTypes()
                If objectType.IsClass AndAlso Not objectType.IsAbstract AndAlso interfaceType.IsAssignableFrom(objectType) Then
                    Return Activator.CreateInstance(objectType)
                End If
            Next
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the program parameters (XML) from the program's HKLM key, where the first start seeds them
    ''' and a user or an installer changes them; the defaults when the value cannot be read.
    ''' </summary>
    ''' <returns>The program parameters as the parts read them.</returns>
    Friend Function ReadProgramParameter() As String
        Dim parameter As String = DEFAULT_PROGRAM_PARAMETER

        Try
            Using programKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG)
                If Not programKey Is Nothing Then
                    parameter = CStr(programKey.GetValue(PROGRAM_PARAMETER_VALUE_NAME, DEFAULT_PROGRAM_PARAMETER))
                End If
            End Using
        Catch ex As Exception
            ShowExeption(ex)
        End Try

        Return parameter
    End Function

    ''' <summary>The program's folder (HKLM PATH), which stands for $(PACTwarePath) in the parts' paths.</summary>
    Friend Function GetApplicationPath() As String
        Using programKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG)
            Return CStr(programKey.GetValue("PATH", ""))
        End Using
    End Function

    ''' <summary>A new descriptor id: a GUID in braces, upper case.</summary>
    Friend Function NewDescriptorId() As String
        Return "{" & Guid.NewGuid().ToString().ToUpper() & "}"
    End Function

    ''' <summary>The id of a descriptor (a project, catalogue or window object).</summary>
    Friend Function GetDescriptorId(ByVal descriptor As Object) As String
        Return CType(descriptor, IPACTwareDescriptor).id
    End Function
End Module
