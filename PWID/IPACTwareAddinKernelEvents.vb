''' <summary>
''' Add-in notifications: unload, change and menu change pass the add-in itself, while termination
''' passes only a refid.
''' </summary>
Public Interface IPACTwareAddinKernelEvents
    Sub OnUnload(addin As IPACTwareAddinKernel)
    Sub OnChanged(addin As IPACTwareAddinKernel)
    Sub OnTerminateApplication(refid As String)
    Sub OnMenuChanged(addin As IPACTwareAddinKernel, typ As PACTwareEnumMenuTyp)
End Interface
