''' <summary>
''' User roles 0 to 5; an unset value reads as ID_USER_NOTHING.
''' </summary>
Public Enum PACTwareEnumUserRole
    ID_USER_NOTHING
    ID_USER_OBSERVER
    ID_USER_OPERATOR
    ID_USER_MAINTENANCE
    ID_USER_PLANNINGENGINEER
    ID_USER_ADMINISTRATOR
End Enum
