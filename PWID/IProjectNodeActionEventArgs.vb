''' <summary>
''' Result of a node action: the source descriptor and an ID_OK, ID_FAILED or ID_USERABORT outcome.
''' </summary>
Public Interface IProjectNodeActionEventArgs
    ReadOnly Property Source As IPACTwareDescriptor
    ReadOnly Property Success As PACTwareEnumSuccess
End Interface
