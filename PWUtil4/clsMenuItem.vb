' Holds one menu entry's caption, checked and enabled flags, icon, parent, user-interface type and
' type info, and exposes them through the menu-item interface. Every value is set once in the
' constructor and only read afterwards, so an entry cannot change once built.
Imports PWID

Public Class clsMenuItem
    Inherits clsPWBaseNoDispose
    Implements IPACTwareMenuItem


    Private m_Caption As String
    Private m_Checked As Boolean
    Private m_Enabled As Boolean
    Private m_Icon As System.Drawing.Icon
    ''' <summary>
    ''' The parent is held as the interface type, so any implementation of the menu-item interface
    ''' can be passed.
    ''' </summary>
    Private m_Parent As IPACTwareMenuItem
    Private m_UiTyp As PACTwareEnumUserinterfaceType
    ''' <summary>
    ''' Extra text that goes with m_UiTyp, passed through unchanged.
    ''' </summary>
    Private m_UiTypInfo As String

    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareMenuItem.Caption
        Get
            Caption = m_Caption
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements PWID.IPACTwareMenuItem.Checked
        Get
            Checked = m_Checked
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements PWID.IPACTwareMenuItem.Enabled
        Get
            Enabled = m_Enabled
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides any inherited Icon member, so code using this class type gets the menu icon.
    ''' </summary>
    Public Shadows ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareMenuItem.Icon
        Get
            Icon = m_Icon
        End Get
    End Property

    Public ReadOnly Property Parent() As PWID.IPACTwareMenuItem Implements PWID.IPACTwareMenuItem.Parent
        Get
            Parent = m_Parent
        End Get
    End Property

    Public ReadOnly Property UiTyp() As PWID.PACTwareEnumUserinterfaceType Implements PWID.IPACTwareMenuItem.UiTyp
        Get
            UiTyp = m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo() As String Implements PWID.IPACTwareMenuItem.UiTypInfo
        Get
            UiTypInfo = m_UiTypInfo
        End Get
    End Property

    ''' <summary>
    ''' Arguments are stored exactly as given, with no checks, so Nothing for the icon, parent or
    ''' info text is kept as is.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal checked As Boolean, ByVal enabled As Boolean, ByVal icon As System.Drawing.Icon, ByVal parent As IPACTwareMenuItem, ByVal uityp As PACTwareEnumUserinterfaceType, ByVal uitypinfo As String)
        m_Caption = caption
        m_Checked = checked
        m_Enabled = enabled
        m_Icon = icon
        m_Parent = parent
        m_UiTyp = uityp
        m_UiTypInfo = uitypinfo
    End Sub

End Class
