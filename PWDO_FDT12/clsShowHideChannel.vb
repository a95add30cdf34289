Imports PWID

''' <summary>
''' The device menu's show/hide channels item: started like a window ("####SHOWCHANNEL####" or
''' "####HIDECHANNEL####"), it shows or hides the channel nodes of the device and opens nothing
''' (Initialise returns False).
''' </summary>
Public Class clsShowHideChannel
    Inherits PWUtil4.clsPWBase
    Implements IPACTwareControl

    Public Function Initialise(ByVal eventsink As IPACTwareControlEvents, ByVal srcobj As IPACTwareDescriptor, ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean Implements IPACTwareControl.Initialise
        Dim node As IPACTwareProjectNode = TryCast(srcobj, IPACTwareProjectNode)
        If node IsNot Nothing Then
            For i As Integer = 1 To node.Childs.Count
                If TypeOf node.Childs.Item(i) Is clsProjectNodeChannel Then node.Childs.Item(i).Visible = (typinfo = CCHANNEL_SHOW)
            Next
        End If
        Return False
    End Function

    Public Property Language() As Integer Implements IPACTwareControl.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Function Unload() As Boolean Implements IPACTwareControl.Unload
        Return True
    End Function
End Class
