Imports PWID
Imports PWUtil4

''' <summary>
''' Objects shared by the kernel's classes; set in clsPWBO.New and clsPWBO.Initialise.
''' PWBOLog and PWBOError are PWUtil4's, so its trace and error output reaches the kernel.
''' </summary>
Module modGlobalVariables
    Public PACTware As clsPACTware
    Public MainLanguage As clsLanguage
    Public PWPOUiKernel As IPACTwareUIKernel
    Public PWPOWindowCol As IPACTwareWindowCollection
    Public PWPOGuiInvoke As IPACTwareGUIThreadInvoker
    Public PWBO As IPACTwareKernel
    Public PWBO3 As IPACTwareKernel3
    Public PWBOInt As IPACTwareKernelInt
    Public PWBOAction As IPACTwareAction
    Public PWBOPriv As clsPWBO
    Public PWDB As IPACTwareDatabase
    Public PWDBInt As IPACTwareDatabaseInt
    Public PWUA As IPACTwareUserAuthentication

    ''' <summary>
    ''' Creates the object registered under HKLM &lt;REG&gt;\regkey: PATH = assembly file ("$(PACTwarePath)" = install
    ''' path), OBJECT = "[Namespace.]Class" (no namespace: the assembly's name; empty: the first class implementing
    ''' the interface). Returns Nothing if anything fails or the object lacks interfacename.
    ''' </summary>
    Public Function LoadObject(ByVal regkey As String, ByVal interfacename As String) As Object
        Dim hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim reg As String = PACTware.LocalMachineRegistryPath
        Try
            Dim asm = Reflection.Assembly.LoadFrom(Replace(CStr(clsRegistry.GetRegValue(hklm, reg, regkey, "PATH", "")), "$(PACTwarePath)", PACTware.Path))
            Dim objname As String = clsRegistry.GetRegValue(hklm, reg, regkey, "OBJECT", "")
            If objname = "" Then
                objname = Array.Find(asm.GetTypes, Function(t) t.IsClass AndAlso t.GetInterface(interfacename) IsNot Nothing).FullName
            ElseIf InStr(objname, ".") = 0 Then
                objname = asm.GetName.Name & "." & objname
            End If
            Dim obj = asm.CreateInstance(objname)
            If obj IsNot Nothing AndAlso obj.GetType.GetInterface(interfacename) IsNot Nothing Then Return obj
            ShowData(PROT_ERROR, "LoadObject " & regkey & ": <" & objname & "> missing or not " & interfacename)
        Catch ex As Exception
            ShowData(PROT_ERROR, "LoadObject " & regkey & ": " & ex.Message)
        End Try
        Return Nothing
    End Function
End Module
