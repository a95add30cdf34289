''' <summary>
''' Node states numbered 0 to 12; an unset value reads as STATE_NOTLOADED.
''' </summary>
Public Enum PACTwareEnumProjectNodeState
    STATE_NOTLOADED
    STATE_UP
    STATE_NEWCREATED
    STATE_EXISTINGCREATED
    STATE_NEWENABLED
    STATE_RUNNING
    STATE_CONFIGURED
    STATE_COMMUNICATIONSET
    STATE_GOINGONLINE
    STATE_ONLINE
    STATE_GOINGOFFLINE
    STATE_DESTROYED
    STATE_ZOMBIE
End Enum
