''' <summary>
''' Sink for the actions of IPACTwareAction; ScanDeviceCatalogueValid is the only member returning a
''' value, and the rest are notifications.
''' </summary>
Public Interface IPACTwareActionEvents
    Sub OnOpenProject(success As Boolean)
    Sub OnNewProject(success As Boolean)
    Sub OnSaveProject()
    Function ScanDeviceCatalogueValid() As Boolean
    Sub OnScanDeviceCatalgue(success As Boolean)
    Sub OnChangeState(id As String, state As Boolean)
End Interface
