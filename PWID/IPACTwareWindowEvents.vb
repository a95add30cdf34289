''' <summary>
''' Load and unload callbacks; UnloadValid returns a Boolean answer about unloading.
''' </summary>
Public Interface IPACTwareWindowEvents

    Sub OnLoad(ByVal wnd As IPACTwareWindow)
    Function UnloadValid(ByVal wnd As IPACTwareWindow) As Boolean
    Sub OnUnload(ByVal wnd As IPACTwareWindow)

End Interface
