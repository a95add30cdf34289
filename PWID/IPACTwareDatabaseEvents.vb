''' <summary>
''' Sink for save, load and lock notifications; OnUnLockData is the only member returning a Boolean.
''' </summary>
Public Interface IPACTwareDatabaseEvents
    Sub OnSaveData(name As String)
    Sub OnLoadData(name As String)
    Sub OnLockData(ThisObject As IPACTwareDescriptor)
    Function OnUnLockData(ThisObject As IPACTwareDescriptor) As Boolean
End Interface
