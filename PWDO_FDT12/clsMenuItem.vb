' Holds the state of one menu entry: caption, check and enable flags, icon, parent entry, and a
' user-interface type with its extra info. The constructor fills every field, and the interface
' exposes them all read-only. The Friend setters let code in this assembly change every field
' except the icon afterwards, so outside callers can only read.
Imports System.Drawing


Public Class clsMenuItem
    Inherits PWUtil4.clsPWBaseNoDispose
    Implements PWID.IPACTwareMenuItem

#Region "Local Objects"

    'Local Vars
    Private m_Caption As String
    ''' <summary>
    ''' Check and enable flags start as given to the constructor and change only through SetChecked
    ''' and SetEnabled.
    ''' </summary>
    Private m_Checked As Boolean
    Private m_Enabled As Boolean
    ''' <summary>
    ''' Set only in the constructor and has no setter, so replacing the icon means creating a new
    ''' item.
    ''' </summary>
    Private m_Icon As Icon
    Private m_Parent As PWID.IPACTwareMenuItem
    Private m_UiTyp As PWID.PACTwareEnumUserinterfaceType
    Private m_UiTypInfo As String
#End Region

#Region "Local Functions"

    Friend Sub SetEnabled(ByVal bValue As Boolean)
        m_Enabled = bValue
    End Sub

    Friend Sub SetChecked(ByVal bValue As Boolean)
        m_Checked = bValue
    End Sub

    ''' <summary>
    ''' The parameter is ByRef but only read, so the caller's variable is left unchanged; passing
    ''' Nothing makes Parent return Nothing.
    ''' </summary>
    Friend Sub SetParent(ByRef bValue As PWID.IPACTwareMenuItem)
        m_Parent = bValue
    End Sub

    Friend Sub SetUITypeInfo(ByVal sVal As String)
        m_UiTypInfo = sVal
    End Sub

    Friend Sub SetUIType(ByVal enumVal As PWID.PACTwareEnumUserinterfaceType)
        m_UiTyp = enumVal
    End Sub

    Friend Sub SetCaption(ByVal Value As String)
        m_Caption = Value
    End Sub

#End Region

#Region "Interface Functions"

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

    Public ReadOnly Property Icon() As Icon Implements PWID.IPACTwareMenuItem.Icon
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

#End Region

#Region "Init"

    ''' <summary>
    ''' Stores every argument as given, without checks, so a Nothing icon, parent or string is
    ''' returned unchanged by the matching property.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal checked As Boolean, ByVal enabled As Boolean, ByVal icon As Icon, ByVal parent As PWID.IPACTwareMenuItem, ByVal uityp As PWID.PACTwareEnumUserinterfaceType, ByVal uitypinfo As String)
        MyBase.New()
        m_Caption = caption
        m_Checked = checked
        m_Enabled = enabled
        m_Icon = icon
        m_Parent = parent
        m_UiTyp = uityp
        m_UiTypInfo = uitypinfo
    End Sub

#End Region

End Class
