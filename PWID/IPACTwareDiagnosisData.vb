Public Interface IPACTwareDiagnosisData
    ''' <summary>
    ''' Takes a GUI thread invoker besides the kernel, alongside the separate GUI-thread access
    ''' members.
    ''' </summary>
    Function Initialize(pwbo As IPACTwareKernel, guiThreadInvoker As IPACTwareGUIThreadInvoker) As Boolean

    ''' <summary>
    ''' Both views are typed Object, so callers must cast them before use beyond Object.
    ''' </summary>
    ReadOnly Property CurrentStateDataView As Object

    ReadOnly Property HistoryStateDataView As Object

    ''' <summary>
    ''' The control is passed as Object, and DisableGuiThreadAccess takes no argument.
    ''' </summary>
    Sub EnableGuiThreadAccess(control As Object)

    Sub DisableGuiThreadAccess()

    ''' <summary>
    ''' The table is named by a string, the same kind of key that Clear takes.
    ''' </summary>
    Function SetRowFilter(tableName As String, conditionText As String, showOnlyLastState As Boolean) As Boolean

    ''' <summary>
    ''' Export the PWID data into a specified CSV file
    ''' </summary>
    ''' <param name="fullFileName">the full qualified file name containing path to export the data</param>
    ''' <param name="includeHeaderRow">whether or not the header row should be included in the exported file</param>
    Sub ExportToCsv(fullFileName As String, includeHeaderRow As Boolean)

    ''' <summary>
    ''' Imports the content of a CSV file into the PWID data
    ''' </summary>
    ''' <param name="fullFileName">Specifies the full qualified file name containing path to import from</param>
    Sub ImportFromCsv(fullFileName As String)

    ''' <summary>
    ''' Takes a tableName, so clearing is scoped to one named table.
    ''' </summary>
    Sub Clear(tableName As String)
End Interface
