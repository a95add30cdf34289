Namespace ButtonLibrary
    ''' <summary>The buttons of a ButtonBar.</summary>
    Public Class CommandButton
        Inherits Button
    End Class

    ''' <summary>A panel holding a window's command buttons; the designers set UseMaxLeftOffset.</summary>
    Public Class ButtonBar
        Inherits Panel

        Public Property UseMaxLeftOffset() As Boolean
    End Class
End Namespace
