' Holds the values describing one menu entry and exposes them through the PWID menu item
' interface. The constructor stores all seven arguments in backing fields, and each read-only
' property returns its field unchanged. This part of the class offers no way to alter an item
' after it is built. Parent refers to another interface item, which lets entries form a hierarchy.
Imports PWID

Partial Public Class clsMenuItem
    Inherits PWUtil4.clsPWBaseNoDispose
    Implements PWID.IPACTwareMenuItem

    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareMenuItem.Caption
        Get
            Return m_Caption
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements PWID.IPACTwareMenuItem.Checked
        Get
            Return m_Checked
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements PWID.IPACTwareMenuItem.Enabled
        Get
            Return m_Enabled
        End Get
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareMenuItem.Icon
        Get
            Return m_Icon
        End Get
    End Property

    Public ReadOnly Property Parent() As PWID.IPACTwareMenuItem Implements PWID.IPACTwareMenuItem.Parent
        Get
            Return m_Parent
        End Get
    End Property

    Public ReadOnly Property UiTyp() As PWID.PACTwareEnumUserinterfaceType Implements PWID.IPACTwareMenuItem.UiTyp
        Get
            Return m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo() As String Implements PWID.IPACTwareMenuItem.UiTypInfo
        Get
            Return m_UiTypInfo
        End Get
    End Property

    ''' <summary>
    ''' Arguments are stored as given, with no checks, so a null caption, icon or parent passes
    ''' straight through to the matching property.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal checked As Boolean, ByVal enabled As Boolean, ByVal icon As System.Drawing.Icon, ByVal parent As PWID.IPACTwareMenuItem, ByVal uityp As PWID.PACTwareEnumUserinterfaceType, ByVal uitypinfo As String)
        m_Caption = caption
        m_Checked = checked
        m_Enabled = enabled
        m_Icon = icon
        m_Parent = parent
        m_UiTyp = uityp
        m_UiTypInfo = uitypinfo
    End Sub

End Class
