''' <summary>
''' Adds Before hooks for open, new, save and scan, plus OnSaveProject2, which carries the success
''' flag that OnSaveProject lacks.
''' </summary>
Public Interface IPACTwareActionEvents2
    Inherits IPACTwareActionEvents

    Sub OnSaveProject2(success As Boolean)
    Sub BeforeOpenProject()
    Sub BeforeNewProject()
    Sub BeforeSaveProject()
    Sub BeforeScanDeviceCatalogue()
End Interface
