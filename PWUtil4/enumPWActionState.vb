' Numbers an action's states in steps of five: initialized, active, then success, cancel or error.
Imports PWID.PACTwareEnumError
Imports PWID.PACTwareEnumLogTyp
Imports PWID.PACTwareEnumUserinterfaceType
Imports PWID.PACTwareEnumBLOBType


Public Enum enumPWActionState
    INITIALIZED = 0
    ACTIVE = 5
    DONESUCCESS = 10
    DONECANCEL = 15
    DONEERROR = 20
End Enum
