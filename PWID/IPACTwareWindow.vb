''' <summary>
''' A shown window with a read-only type, source descriptor, user-interface type and info, and a
''' writable caption and language. It has Show and Unload, and OnProgress takes a Single progress
''' and a state text. Sinks implement IPACTwareWindowEvents.
''' </summary>
Public Interface IPACTwareWindow

    '-------------------------------------------------
    Function AddEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean
    Function RemoveEventSink(ByVal sink As IPACTwareWindowEvents) As Boolean

    '-------------------------------------------------
    ReadOnly Property Typ() As PACTwareEnumWindowTyp
    ReadOnly Property Source() As IPACTwareDescriptor
    ReadOnly Property UiTyp() As PACTwareEnumUserinterfaceType
    ReadOnly Property UiTypInfo() As String
    Property Caption() As String

    '-------------------------------------------------
    Sub Show()
    Function Unload() As Boolean
    Property Language() As Integer
    Function OnProgress(ByVal progress As Single, ByVal state As String) As Boolean
End Interface
