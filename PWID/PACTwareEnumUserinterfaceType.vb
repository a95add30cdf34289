''' <summary>
''' Every value is set explicitly, so a stored or passed integer keeps its meaning if members are
''' reordered. An integer such as 10 still converts to this type but matches no named member.
''' </summary>
Public Enum PACTwareEnumUserinterfaceType
    ''' <summary>
    ''' Values are explicit and have gaps: 10, 18 and 19 are not assigned.
    ''' </summary>
    PW_FRM_USERDEFINED = 0
    PW_FRM_CONFIGURATION = 1
    PW_FRM_PARAMETER = 2
    PW_FRM_DIAGNOSIS = 3
    'Driftsimulation
    PW_FRM_SIMULATE = 4
    PW_FRM_ONLINE = 5
    PW_FRM_SERVICE = 6
    PW_FRM_MEASUREMENT = 7
    PW_FRM_TREND = 8
    PW_FRM_SETVALUE = 9
    PW_FRM_ASSET_MANAGEMENT = 11
    PW_FRM_AUDIT_TRAIL = 12
    PW_FRM_MANAGEMENT = 13
    PW_FRM_OFFLINE_COMPARE = 14
    PW_FRM_ONLINE_COMPARE = 15
    PW_FRM_PROPERTIES = 16
    PW_FRM_EDIT = 17
    PW_FRM_DEVICEDEFINED = 20
    PW_FRM_ABOUT = 21
    PW_FRM_OPTIONS = 22
    PW_FRM_PWPOWINDOW = 23
    PW_FRM_ADDIN_STANDARD = 24
End Enum
