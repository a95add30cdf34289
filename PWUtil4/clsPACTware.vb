''' <summary>
''' Resolves the application's folders once, at construction. The install path comes from a
''' LocalMachine registry value, and the XML and XSL data folders sit beneath it. Template, common
''' data and schema folders go under the machine-wide application data folder, falling back to the
''' install path when that folder cannot be obtained. The other properties only return these stored
''' paths or registry path constants.
''' </summary>
Public Class clsPACTware

    Private Declare Function SHGetFolderPath Lib "shell32.dll" Alias "SHGetFolderPathA" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByVal hToken As Integer, ByVal dwFlags As Integer, ByVal lpszPath As String) As Integer

    Private Const CSIDL_COMMON_APPDATA As Integer = &H23
    Public Const CSETTINGSUSER As String = "Settings"
    Public Const CSETTINGSITEMVIEW2 As String = "frmDiagnosisStateview"
    Private m_Path As String
    Private m_XMLTemplatePath As String
    Private m_XSLTemplatePath As String
    Private m_XMLSchemaPath As String
    Private m_PactwareCommonDataPath As String = ""
    Private m_PactwareTemplatePath As String = ""

    Public ReadOnly Property Path() As String
        Get
            Return m_Path
        End Get
    End Property

    Public ReadOnly Property XSLTemplatePath() As String
        Get
            Return m_XSLTemplatePath
        End Get
    End Property

    Public ReadOnly Property XMLTemplatePath() As String
        Get
            Return m_XMLTemplatePath
        End Get
    End Property

    Public ReadOnly Property XMLSchemaPath() As String
        Get
            Return m_XMLSchemaPath
        End Get
    End Property

    Public ReadOnly Property TemplatePath() As String
        Get
            Return m_PactwareTemplatePath
        End Get
    End Property

    Public ReadOnly Property CommonAppSettingsPath() As String
        Get
            Return m_PactwareCommonDataPath
        End Get
    End Property

    Public ReadOnly Property LocalMachineRegistryPath() As String
        Get
            Return REG_PACTWARE
        End Get
    End Property

    Public ReadOnly Property LocalMachineRegistryCorePath() As String
        Get
            Return REG_PACTWARE_CORE
        End Get
    End Property

    Public ReadOnly Property CurrentUserRegistryPath() As String
        Get
            Return clsRegistry.CREGPATHUSER
        End Get
    End Property

    Public Sub New()

        ' Reads the PATH value under REG_PACTWARE. AddDirSep ensures a trailing separator, so the
        ' folder names below can be appended directly.
        m_Path = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, REG_PACTWARE, "", "PATH", "")
        m_Path = clsFile.AddDirSep(m_Path)
        m_XMLTemplatePath = m_Path & "XmlData\"
        m_XSLTemplatePath = m_Path & "XslData\"
        Dim CommonAppData As String
        Dim Result As Integer

        ' The API fills a preallocated 260-character buffer. The call is wrapped in Try so that a
        ' failing entry point is treated like an error result.
        CommonAppData = Space(260)
        Try
            Result = SHGetFolderPath(0, CSIDL_COMMON_APPDATA, 0, 0, CommonAppData)
        Catch ex As Exception
            Result = -1
        End Try

        ' A non-zero result means failure. The install path then serves as both the template root
        ' and the data path, so the schema folder also ends up beneath it. On success, the buffer
        ' is split at vbNullChar before the root and data subpaths are appended.
        If Result <> 0 Then
            CommonAppData = m_Path
            m_PactwareTemplatePath = CommonAppData
        Else
            ' den Pfad selektieren
            CommonAppData = clsStringUtil.NextString(CommonAppData, vbNullChar, "", False)
            m_PactwareTemplatePath = clsFile.AddDirSep(CommonAppData) & PACTWARE_ROOTPATH
            CommonAppData = clsFile.AddDirSep(CommonAppData) & PACTWARE_DATAPATH

        End If
        m_PactwareTemplatePath &= "ProjectTemplate\"
        m_PactwareCommonDataPath = CommonAppData
        m_XMLSchemaPath = CommonAppData & "FDT XML Schemas\"
    End Sub
End Class
