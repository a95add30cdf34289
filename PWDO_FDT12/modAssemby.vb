' Creates objects from COM ProgIDs or from .NET assemblies and reports failures either to the
' caller through errortext or through ShowMessage. LoadDtm builds on LoadComObject, casts the
' result to Jigfdt.Fdt100.IDtm and calls InitNew on the persistence interface the object exposes.
' LoadObjectByReg and LoadObjectControl only collect an assembly path, an object name and a
' namespace prefix, from local-machine registry values or from a control's ProgId string, and hand
' them to LoadObject. LoadObject loads the assembly and creates the named type, or the first type
' that implements the requested interface. It returns Nothing unless the result implements that
' interface.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports PWID
Imports PWUtil4
Imports Jigfdt
Imports PWFdtConnector

Module modAssemby
    ''' <summary>
    ''' Uses late-bound COM creation by ProgID. On failure it returns Nothing and leaves the
    ''' exception message in errortext; on success it clears errortext.
    ''' </summary>
    Public Function LoadComObject(ByVal classname As String, Optional ByRef errortext As String = "") As Object
        Dim ClassType As System.Type
        Dim Obj As Object = Nothing

        Try
            Obj = CreateObject(classname)
            errortext = ""
        Catch exp As System.Exception
            errortext = exp.Message
        End Try

        Return Obj
    End Function

    Public Function LoadDtm(ByVal classname As String, Optional ByRef errortext As String = "") As Jigfdt.Fdt100.IDtm
        Dim Obj As Object
        Dim Dtm As Jigfdt.Fdt100.IDtm = Nothing

        Obj = LoadComObject(classname, errortext)
        If Not Obj Is Nothing Then
            Try
                ' If the object lacks IDtm, DirectCast throws and Dtm stays Nothing, with the
                ' message in errortext.
                Dtm = DirectCast(Obj, Jigfdt.Fdt100.IDtm)
                ' Stream initialisation takes precedence, and the property-bag InitNew runs only
                ' when the stream interface is absent. Dtm is already set at this point, so if
                ' InitNew throws, the caller still gets the object, with errortext filled.
                If TypeOf Obj Is COMInterop.UCOMIPersistStreamInit Then
                    Dim streaminit As COMInterop.UCOMIPersistStreamInit
                    streaminit = DirectCast(Obj, COMInterop.UCOMIPersistStreamInit)
                    streaminit.InitNew()
                Else
                    If TypeOf Obj Is COMInterop.UCOMIPersistPropertyBag Then
                        Dim propertybag As COMInterop.UCOMIPersistPropertyBag
                        propertybag = DirectCast(Obj, COMInterop.UCOMIPersistPropertyBag)
                        propertybag.InitNew()
                    End If
                End If
            Catch exp As System.Exception
                errortext = exp.Message
            End Try
        End If

        Return Dtm
    End Function

    Public Function LoadObjectByReg(ByVal registrypath As String, ByVal objecttype As String) As Object
        Dim localmachineregpath As String = modGlobalVariables.PACTware.LocalMachineRegistryPath
        Dim paths, dllname, msgtext, objname As String


        ' PATH names the assembly file, OBJECT the class name, and the key's default value
        ' supplies the display text used in error messages.
        paths = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localmachineregpath, registrypath, "PATH", "")
        objname = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localmachineregpath, registrypath, "OBJECT", "")
        ' The piece that NextString returns for the dot is passed to LoadObject as the namespace
        ' prefix.
        dllname = clsStringUtil.NextString(objname, ".")
        msgtext = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, localmachineregpath, registrypath, "", "")
        ' An empty default value falls back to the registry path, so messages still name the
        ' entry.
        If msgtext = "" Then msgtext = registrypath

        Return LoadObject(paths, objname, dllname, objecttype, msgtext)
    End Function

    Public Function LoadObjectControl(ByVal src As Object, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Object
        Dim dllname, clsname, paths As String
        Dim iControlSrc As PWID.IPACTwareControlInformation

        iControlSrc = DirectCast(src, PWID.IPACTwareControlInformation)
        clsname = iControlSrc.GetUserInterfaceProgId(typ, typinfo)
        If clsname = "" Then Return False

        paths = ""
        ' A ProgId of the form path|name carries the assembly path before the bar. Without a bar,
        ' paths stays empty and LoadObject searches the assembly that defines src's type.
        If InStr(clsname, "|") > 0 Then paths = clsStringUtil.NextString(clsname, "|")
        dllname = ""
        If InStr(clsname, ".") > 0 Then dllname = clsStringUtil.NextString(clsname, ".")
        ' The required interface is fixed here, and "Window" only labels error messages.
        Return LoadObject(paths, clsname, dllname, "IPACTwareControl", "Window", src)
    End Function

    Public Function LoadObject(ByVal objpath As String, ByVal objname As String, ByVal clsname As String, ByVal objecttype As String, ByVal msgstr As String, Optional ByVal srcobj As Object = Nothing) As Object
        Dim Asm As System.Reflection.Assembly
        Dim Obj As Object = Nothing
        Dim InterType As System.Type
        Dim InstType As System.Type
        Dim exp, exp2, exp3 As System.Exception


        ' The placeholder constant is replaced by the install path from modGlobalVariables before
        ' any file access.
        objpath = Replace(objpath, CPACTWARE_PATH_PLACEHOLDER, modGlobalVariables.PACTware.Path)
        LoadObject = Nothing
        If objpath = "" And srcobj Is Nothing Then
            If clsFile.FileExist(objpath) = False Then
                ShowMessage(ERR_OBJ_NOT_FOUND, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, msgstr & "|" & objpath)
                Exit Function
            End If
        End If

        ' With a path, the assembly is loaded from that file; otherwise the assembly that defines
        ' srcobj's type is used.
        If objpath <> "" Then
            Try
                Asm = Reflection.Assembly.LoadFrom(objpath)
            Catch exp
                ShowMessage(ERR_OBJ_LOAD, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, msgstr & "|" & objpath & "|" & exp.Message)
                Exit Function
            End Try
        Else
            Asm = Reflection.Assembly.GetAssembly(srcobj.GetType)
        End If

        Obj = Nothing
        ' Types are scanned in assembly order, and the first one that implements objecttype and
        ' can be created is used. Exceptions for each type are swallowed, so one failing type does
        ' not end the scan.
        If objname = "" Then
            'Unknown objectname --> try each class in assembly
            For Each InstType In Asm.GetTypes
                Try
                    InterType = InstType.GetInterface(objecttype)
                    If Not InterType Is Nothing Then
                        Obj = Asm.CreateInstance(InstType.FullName)
                    End If
                Catch exp2
                End Try
                If Not Obj Is Nothing Then Exit For
            Next

            If Obj Is Nothing Then
                ShowMessage(ERR_OBJ_LOAD, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, msgstr & "|" & objpath & "|NO PWBO object available in DLL")
            End If

        Else
            Try
                ' Without a prefix, the assembly's simple name is used; for example, assembly Foo
                ' with objname Bar gives Foo.Bar. If no such type exists, CreateInstance returns
                ' Nothing and a message is shown.
                If clsname = "" Then clsname = Asm.GetName.Name
                Obj = Asm.CreateInstance(clsname & "." & objname)
                If Obj Is Nothing Then ShowMessage(ERR_OBJ_LOAD, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, msgstr & "|" & objpath & "|Object <" & Asm.GetName.Name & "." & objname & "> not in DLL")
            Catch exp3
                ShowMessage(ERR_OBJ_LOAD, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, msgstr & "|" & objpath & "|" & exp3.Message)
                Exit Function
            End Try
        End If

        'Check objecttype
        If Not Obj Is Nothing Then
            ' This check covers both branches, so a named type that lacks objecttype comes back as
            ' Nothing without a message.
            InstType = Obj.GetType
            InterType = InstType.GetInterface(objecttype)
            If InterType Is Nothing Then Obj = Nothing
        End If

        LoadObject = Obj
    End Function

End Module
