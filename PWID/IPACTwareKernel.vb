''' <summary>
''' Central access point that hands out the user interface kernel, project, clipboard, catalogue,
''' database and user authentication objects. It keeps the selected project, clipboard and catalogue
''' nodes as settable properties, and IPACTwareKernelEvents sinks get one selection callback for
''' each of the three. GetLastError returns the error number and text through ByRef arguments.
''' </summary>
Public Interface IPACTwareKernel

    Function AddEventSink(sink As IPACTwareKernelEvents) As Boolean
    Function RemoveEventSink(sink As IPACTwareKernelEvents) As Boolean
    ReadOnly Property UserRole As PACTwareEnumUserRole
    ReadOnly Property UserName As String
    Function UserInterface() As IPACTwareUIKernel
    Function Project() As IPACTwareProject
    Property SelectedProjectNode As IPACTwareProjectNode
    Property SelectedClipboardNode As IPACTwareProjectNode
    Property SelectedCatalogueNode As IPACTwareCatalogueNode
    ''' <summary>
    ''' Returns the same IPACTwareProject type as Project.
    ''' </summary>
    Function Clipboard() As IPACTwareProject
    Function Catalogue() As IPACTwareCatalogueNodeCollection
    Function Database() As IPACTwareDatabase
    Function UserAuthentication() As IPACTwareUserAuthentication
    Function GetLastError(ByRef errornum As Integer, ByRef errordesc As String) As Boolean
    ReadOnly Property Language As Integer

End Interface
