''' <summary>
''' Adds a project node given as an existing IPACTwareProjectNode instead of by ids.
''' </summary>
Public Interface IPACTwareProjectInt

    Function AddProjectNode(ByVal node As IPACTwareProjectNode) As Boolean

End Interface
