' Holds XML text for FDT exchanges. One environment document is fixed and declares frame version
' 1.2.1. Two call templates carry literal placeholder tokens in their attribute values. The XPath
' strings read version data, device or block types, function lists and the application id from an
' information document; those starting with "x:" are absolute and need that prefix bound in
' whatever namespace manager runs the query.
Option Explicit On 

Module modFDTXmlConstants

    Public Const CFDT_ENVIRONMENT_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
    "<FDT xmlns=""x-schema:DTMEnvironmentSchema.xml"" xmlns:fdtvers=""x-schema:DTMInformationSchema.xml""" & vbCrLf & _
    "xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtappid=""x-schema:FDTApplicationIdSchema.xml"">" & vbCrLf & _
    "<FrameVersion>" & vbCrLf & _
    "<fdtvers:FDTVersion major=""1"" minor=""2"" release=""1"" build=""0"" />" & vbCrLf & _
    "</FrameVersion>" & vbCrLf & _
    "</FDT>"

    'Funktion des DTMs aufrufen
    Public Const CFDT_FUNCID_PLACEHOLDER As String = "$(FUNCID)"
    ''' <summary>
    ''' The functionId attribute holds the literal token $(FUNCID), so this string is a template;
    ''' replacing that token with an id yields a concrete call document.
    ''' </summary>
    Public Const CFDT_FUNCTIONCALL_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
       "<FDT xmlns=""x-schema:DTMFunctionCallSchema.xml"" xmlns:func=""x-schema:DTMFunctionsSchema.xml""" & vbCrLf & _
      "xmlns:appId=""x-schema:FDTApplicationIdSchema.xml"" xmlns:ops=""x-schema:FDTOperationPhaseSchema.xml"">" & vbCrLf & _
      "<FDTFunctionCall func:functionId=""" & CFDT_FUNCID_PLACEHOLDER & """/>" & vbCrLf & _
      "</FDT>"

    Public Const CFDT_SYSTEMGUILABEL_PLACEHOLDER As String = "$(SYSTEMGUILABEL)"
    ''' <summary>
    ''' Works like the function call template: the token $(SYSTEMGUILABEL) inside the attribute is
    ''' the only variable part.
    ''' </summary>
    Public Const CFDT_SYSTEMGUILABEL_INSTANCE As String = "<?xml version=""1.0""?>" & vbCrLf & _
    "<FDT xmlns=""x-schema:DTMSystemGuiLabelSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" & vbCrLf & _
    "<SystemGuiLabel fdt:systemGuiLabel=""" & CFDT_SYSTEMGUILABEL_PLACEHOLDER & """/>" & vbCrLf & _
    "</FDT>"


    'Xpathes für die Information des DTMs
    Public Const CFDT_VERSIONINFO As String = "fdt:VersionInformation"
    Public Const CFDT_DEVICETYPE As String = "fdt:DtmDeviceType"
    Public Const CFDT_BTM_DEVICETYPE As String = "btm:BtmBlockType"
    Public Const CFDT_DEVICETYPE_INFORMATION As String = "deviceTypeInformation"
    Public Const CFDT_DEVICETYPE_CLASSIFICATION As String = "classificationId"
    ''' <summary>
    ''' These four paths are relative to the device type node, e.g. the vendor path becomes
    ''' "fdt:VersionInformation/vendor".
    ''' </summary>
    Public Const CFDT_VERSIONINFO_VENDOR As String = CFDT_VERSIONINFO & "/" & "vendor"
    Public Const CFDT_VERSIONINFO_DEVICE As String = CFDT_VERSIONINFO & "/" & "name"
    Public Const CFDT_VERSIONINFO_VERSION As String = CFDT_VERSIONINFO & "/" & "version"
    Public Const CFDT_VERSIONINFO_DATE As String = CFDT_VERSIONINFO & "/" & "date"

    ''' <summary>
    ''' Absolute paths from the document root; the BTM variants differ only in the
    ''' BtmInfo/BtmBlockTypes steps.
    ''' </summary>
    Public Const CFDT_DEVICES As String = "x:FDT/x:DtmInfo/x:DtmDeviceTypes"
    Public Const CFDT_BTM_DEVICES As String = "x:FDT/x:BtmInfo/x:BtmBlockTypes"
    Public Const CFDT_MAIN_INFO As String = "x:FDT/x:DtmInfo"
    Public Const CFDT_BTM_MAIN_INFO As String = "x:FDT/x:BtmInfo"

    'Function-Tags und Attribute
    Public Const CFDT_FUNCTION As String = "Function"
    Public Const CFDT_FUNCTIONS As String = "x:FDT/x:Functions"
    Public Const CFDT_FUNCTIONNAME As String = "fdt:name"

    Public Const CFDT_APPID As String = "appId:ApplicationId"
    Public Const CFDT_DEFAULTFUNCTION As String = "x:FDT/defaultFunctionId"

End Module
