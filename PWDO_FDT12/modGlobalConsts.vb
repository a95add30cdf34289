' Gathers program-wide values: version numbers, marker strings, node property tag names, category
' and interface ids, class GUIDs, registry names and flag enums. The one piece of logic is a
' lazily opened registry key kept in a module field. The DTM_TYPE flags and the category ids hold
' repeated values, so code that combines or compares them cannot always tell members apart.
Option Explicit On 
Module modGlobalConsts
    Public Const APPMAJOR As Integer = 4
    Public Const APPMINOR As Integer = 1
    Public Const APPREVISION As Integer = 0
    Public Const APPMINORREVISION As Integer = 52
    Public Const APPVERSION As String = "4.1.0.52"

    ''' <summary>
    ''' The surrounding # characters make these markers unlikely to clash with real channel names or
    ''' parameters.
    ''' </summary>
    Public Const CCHANNEL_HIDE As String = "####HIDECHANNEL####"
    Public Const CCHANNEL_SHOW As String = "####SHOWCHANNEL####"
    Public Const CPARAMETERONLY As String = "##PW_PARAMETER_ONLY##"


    ''' <summary>
    ''' Three thread modes as plain integers: 0 none, 1 single, 2 multi.
    ''' </summary>
    Public Const CTHREAD_NONE As Integer = 0
    Public Const CTHREAD_SINGLE As Integer = 1
    Public Const CTHREAD_MULTI As Integer = 2

    'Node properties (tags)
    Public Const CNODE_VERSION As String = "Version"
    Public Const CNODE_TYPE As String = "NodeType"
    Public Const CNODE_VENDOR As String = "Vendor"
    Public Const CNODE_ID As String = "Id"
    Public Const CNODE_NAME As String = "Name"
    Public Const CNODE_CLASSNAME As String = "Classname"

    Public Const CNODE_DATAID As String = "DataId"
    Public Const CNODE_DATA As String = "Data"
    Public Const CNODE_DTM_DATAID As String = "DtmDataId"
    Public Const CNODE_DTM_DATA As String = "DtmData"
    Public Const CNODE_DTM_DATASTREAM As String = "DtmDataStream"

    Public Const CNODE_CREATIONDATE As String = "CreationDate"
    Public Const CNODE_CHANGEDATE As String = "ChangeDate"
    Public Const CNODE_COMMENT As String = "Comment"

    Public Const CNODE_SINGLECHANNEL As String = "SingleChannel"
    Public Const CNODE_CHANNEL As String = "Channel"
    Public Const CNODE_VISIBLE As String = "Visible"
    Public Const CNODE_CAPTION As String = "Caption"

    Public Const CNODE_TAGNAME As String = "Tagname"
    Public Const CNODE_ADDRESS As String = "Address"

    Public Const CNODE_DEVICECHANGESTATE As String = "DeviceChangeState"

    Public Const CNODE_DATASET_ID As String = "DatasetId"
    Public Const CNODE_DATASET_DESCRIPTION As String = "DatasetDescription"
    Public Const CNODE_PROTOCOLL As String = "Protocoll"
    Public Const CNODE_PROTOCOLLID As String = "ProtocollId"

    Public Const CWINDOWDEFAULT As String = "PACTWAREWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings"

    'Liste der Geräte-DTMs beim scannen öffnen
    Public Const CSCANLIST As String = "##SCANLIST##"
    Public Const CSELECTCHANNEL As String = "##SELECTCHANNEL##"

    'Name und Id von Default-KNoten
    'Root
    Public Const CAT_ROOT As Short = 0
    Public Const CAT_EVERYONE As Short = 0
    Public Const CAT_NOTHING As Short = 0
    Public Const CAT_DRIVER As Short = 1
    Public Const CAT_GATEWAY As Short = 2
    Public Const CAT_DEVICE As Short = 3
    Public Const CAT_BLOCKDEVICE As Short = 4

    ''' <summary>
    ''' The hexadecimal literal equals 268435457 in decimal, with only the top nibble and the lowest
    ''' bit set.
    ''' </summary>
    Public Const INT_FDT100_HART As Integer = &H10000001

    ''' <summary>
    ''' -1 stays apart from INT_PC (0), so "none" and the PC entry do not collide.
    ''' </summary>
    Public Const INT_NOTHING As Short = -1
    Public Const INT_PC As Short = 0

    'Textstring für den MDI-Container unter den die FDT-DTMs verwaltet werden
    Public Const CPWFDTCONNECTORUI As String = "###PWFDTCONNECTORUI###"

    Public Const CCLASSID_PWDO_FDT As String = "{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}"
    Public Const CCLASSID_DEBUG As String = "{014E0071-2B69-4970-AB2E-34726133179A}"
    Public Const CCLASSID_FDT12_SCAN_CONTROL As String = "{BB9D1304-383F-42c7-8A2E-E6CFB82EC05C}"
    Public Const CCLASSID_FDT12_ABOUT_CONTROL As String = "{5B0F12A7-DE1E-4908-A8D0-CE74F6549942}"
    Public Const CCLASSID_WND_PRINTDEVICE As String = "{71A9A3FC-C869-4fa9-BA90-02184542424D}"

    Public Const CPACTWARE_PATH_PLACEHOLDER As String = "$(PACTwarePath)"

    'Registry consts
    Public Const CREG_VALUENAME_OBJECT As String = "Object"
    Public Const CREG_VALUENAME_PATH As String = "Path"
    Public Const CREG_KEYNAME_SUPPORTED As String = "Supported"
    Public Const CREG_VALUENAME_FDTTYPE As String = "FDTTYPE"
    Public Const CREG_VALUENAME_PROT As String = "PROT"
    Public Const CREG_VALUENAME_DEVICE As String = "DEVICE"
    Public Const CREG_VALUENAME_FDTVERSION_121 As String = "FDT_1_2_1"

    ''' <summary>
    ''' Relative path under HKEY_LOCAL_MACHINE; the property below opens it there.
    ''' </summary>
    Public Const CREG_DIAGNOSIS_SCAN As String = "SOFTWARE\PACTware\PACTware 4.0\DiagnosisScan"
    Public Enum CONTROL_SIZEABLE
        UNKNOWN
        SIZEABLE
        FIXED
        DETERMINE
    End Enum
    ''' <summary>
    ''' Opens the key read-only on first use and caches it in the module field for all later calls;
    ''' the key is never closed here. When the key is absent, OpenSubKey returns Nothing, nothing is
    ''' cached, and every later call tries again, so callers must check for Nothing.
    ''' </summary>
    Public ReadOnly Property CREGKEY_DIAGNOSIS_SCAN() As Microsoft.Win32.RegistryKey
        Get
            If mCREGKEY_DIAGNOSIS_SCAN Is Nothing Then
                With Microsoft.Win32.Registry.LocalMachine
                    mCREGKEY_DIAGNOSIS_SCAN = .OpenSubKey(CREG_DIAGNOSIS_SCAN)
                End With
            End If
            Return mCREGKEY_DIAGNOSIS_SCAN
        End Get
    End Property
    Private mCREGKEY_DIAGNOSIS_SCAN As Microsoft.Win32.RegistryKey = Nothing

    ''' <summary>
    ''' Flag values are powers of two, so they combine with Or; e.g. ID_TYPE_PARAMETER Or
    ''' ID_TYPE_ONLINE = 65. Several pairs share a value (STATE and DIAGNOSE are 2, DESC and
    ''' DTMCONTROL are 8, MONITOR and MEASURE are 16), so a set bit cannot tell those pairs apart.
    ''' </summary>
    Public Enum DTM_TYPE
        ID_TYPE_NOTHING = 0 'DTM unterstützt kein FDT
        ID_TYPE_PARAMETER = 1 'DTM unterstützt Parametrierung
        ID_TYPE_STATE = 2   'DTM c2 Block
        ID_TYPE_DIAGNOSE = 2
        ID_TYPE_INFO = 4      'DTM unterstützt Information
        ID_TYPE_DESC = 8      'DTM unterstützt Beschreibung
        ID_TYPE_DTMCONTROL = 8 'DTM unterstützt DTMControl
        ID_TYPE_MONITOR = 16   'DTM c2 Block
        ID_TYPE_MEASURE = 16   'DTM c2 Block
        ID_TYPE_SIMULATE = 32  'DTM unterstützt Kanalsimulation
        ID_TYPE_ONLINE = 64    'DTM unterstützt Online-Funktionen
        ID_TYPE_SERVICE = 128
        ID_TYPE_TREND = 256
    End Enum

    'DTM-Info
    Friend Const DTM_PARAMETER_XML_BUS_CATEGORY_XPATH As String = "x:FDT/fdt:DtmDeviceType/fdt:BusCategories/fdt:BusCategory"
    Friend Const BUS_CATEGORY_ATTRIBUTE_NAME As String = "busCategory"
End Module

''' <summary>
''' Implicit values are Yes 0, No 1, Dynamic 2, NotSet 3, so a zeroed field reads as Yes rather than
''' NotSet.
''' </summary>
Public Enum enumYesNoDynamic
    Yes
    No
    Dynamic
    NotSet
End Enum
