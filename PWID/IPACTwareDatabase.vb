''' <summary>
''' Database access: register and remove persistent descriptor objects, lock and unlock data between
''' a source and a destination descriptor, and attach IPACTwareDatabaseEvents sinks. Every call
''' reports its result as a Boolean.
''' </summary>
Public Interface IPACTwareDatabase
    Function AddEventSink(sink As IPACTwareDatabaseEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareDatabaseEvents) As Boolean
    Function AddPersistentObject(data As IPACTwareDescriptor) As Boolean
    Function RemovePersistentObject(data As IPACTwareDescriptor) As Boolean
    Function LockData(srcobj As IPACTwareDescriptor, destobj As IPACTwareDescriptor) As Boolean
    Function UnLockData(srcobj As IPACTwareDescriptor, destobj As IPACTwareDescriptor) As Boolean
End Interface
