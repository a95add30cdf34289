''' <summary>
''' Sink with a single argument-free OnUnload callback, which IPACTwareControl.Initialise receives.
''' </summary>
Public Interface IPACTwareControlEvents
    Sub OnUnload()
End Interface
