' Holds shared constants: four GUID strings, three node-type labels for catalogue nodes, nodes and
' channels, and an enum of three FDT version levels whose implicit values run 0 to 2.
Option Explicit On 

Module modFDTConstants

    Public Const CCATID_DTM As String = "{036D1490-387B-11D4-86E1-00E0987270B9}"
    Public Const CCATID_DTM_DOTNET2 As String = "{15E5ED7E-7D14-4E1C-9F83-C5C07730153F}"
    Public Const CCATID_BTM As String = "{036D1690-387B-11D4-86E1-00E0987270B9}"

    Public Const CCATID_COMMUNICATION As String = "{036D1494-387B-11D4-86E1-00E0987270B9}"
    Public Const CNODETYPE_CATNODE As String = "CATALOGUENODE"
    Public Const CNODETYPE_NODE As String = "NODE"
    Public Const CNODETYPE_CHANNEL As String = "CHANNEL"

    Enum FDT_VERSION
        FDT_1_2_0
        FDT_1_2_0_ADDENDUM
        FDT_1_2_1
    End Enum


End Module
