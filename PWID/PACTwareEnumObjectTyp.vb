''' <summary>
''' Object kinds: ID_OTHERS is 0, then the members count upward from 1 to ID_PLANTVIEWNODE at 11.
''' </summary>
Public Enum PACTwareEnumObjectTyp
    ID_OTHERS = 0
    ID_PWBO = 1
    ID_PWPO
    ID_PWDB
    ID_PWUA
    ID_PWADDIN
    ID_PWDO
    ID_PWPROJECTNODE
    ID_PWCATALOGUENODE
    ID_PWUSERINTERFACE
    ID_PWWINDOW
    ID_PLANTVIEWNODE
End Enum
