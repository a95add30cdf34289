Public Enum PACTwareEnumNodeChangeState
    ''' <summary>
    ''' Implicit values 0 to 5; unknown is the default of an unset field.
    ''' </summary>
    ID_PSTATE_UNKNOWN
    ID_PSTATE_DEFAULTVALUE
    ID_PSTATE_PERSISTENTMODIFIED '  persistent Daten ungleich gespeicherten Daten
    ID_PSTATE_TRANSIENTMODIFIED '   persistent Daten ungleich transienten Daten
    ID_PSTATE_PERSISTENTLOADED '    persistent Daten gleich gespeicherten Daten
    ID_PSTATE_TRANSIENTLOADED '     persistent Daten gleich transienten Daten
End Enum
