''' <summary>
''' Extends IPACTwareCatalogueNodeInfo, so implementers must also supply every base member. The
''' version date below is a String, not a DateTime.
''' </summary>
Public Interface IPACTwareCatalogueNodeInfo1
    Inherits IPACTwareCatalogueNodeInfo

    ''' <summary>
    ''' Version of the PACTware Device Type Manager
    ''' </summary>
    ''' <value>String containing the version of the PACTware Device Type Manager</value>
    ''' <returns>String containing the version of the PACTware Device Type Manager</returns>
    ReadOnly Property DTMVersion As String

    ''' <summary>
    ''' Version date of the PACTware Device Type Manager
    ''' </summary>
    ''' <value>String containing version date of the PACTware Device Type Manager</value>
    ''' <returns>String containing version date of the PACTware Device Type Manager</returns>
    ReadOnly Property DTMVersionDate As String
End Interface
