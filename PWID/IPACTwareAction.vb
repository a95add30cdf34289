''' <summary>
''' Project-level actions: open, create and save projects, save and open templates, scan the device
''' catalogue and remove save copies, each call returning a Boolean. Listeners register and
''' unregister IPACTwareActionEvents sinks in pairs, and saves can also be observed through the
''' OnSaveProject event.
''' </summary>
Public Interface IPACTwareAction
    Function AddEventSink(sink As IPACTwareActionEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareActionEvents) As Boolean
    Function SaveProject(name As String) As Boolean
    Function ScanDeviceCatalogue() As Boolean
    Function OpenProject(name As String, mode As PACTwareEnumSaveMode) As Boolean
    Function NewProject(name As String, mode As PACTwareEnumSaveMode) As Boolean
    Function KillSaveCopy(name As String) As Boolean
    ''' <summary>
    ''' Overload that adds the safecopy flag; the one-argument SaveProject above has none.
    ''' </summary>
    Function SaveProject(name As String, safecopy As Boolean) As Boolean
    Event OnSaveProject As OnSaveProjectEventHandler
    Function SaveTemplate() As Boolean
    Function OpenTemplate(mode As PACTwareEnumSaveMode) As Boolean
End Interface
