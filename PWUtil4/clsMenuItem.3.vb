' Holds one menu entry as a fixed set of values that are handed to the constructor and then
' exposed through the IPACTwareMenuItem interface. Each read-only property returns its private
' field directly. No setters exist, so the caption, state, icon, parent and user-interface values
' are set only in the constructor. The Parent reference points to another IPACTwareMenuItem, so
' items can be linked into a nested menu.
Imports PWID
Imports System.Drawing

''' <summary>
''' This class is used to store menuitems.
''' </summary>
Public Class clsMenuItem
    Inherits clsPWBase
    Implements PWID.IPACTwareMenuItem

    Private m_Caption As String
    Private m_Checked As Boolean
    Private m_Enabled As Boolean
    Private m_Icon As Icon
    ''' <summary>
    ''' Typed as the interface rather than as clsMenuItem, so any IPACTwareMenuItem implementation
    ''' can act as the parent.
    ''' </summary>
    Private m_Parent As PWID.IPACTwareMenuItem
    Private m_UiTyp As PWID.PACTwareEnumUserinterfaceType
    ''' <summary>
    ''' Stored as given next to m_UiTyp; nothing in this class checks or relates the two values.
    ''' </summary>
    Private m_UiTypInfo As String

    Public ReadOnly Property Caption As String Implements IPACTwareMenuItem.Caption
        Get
            Return m_Caption
        End Get
    End Property

    Public ReadOnly Property [Checked] As Boolean Implements IPACTwareMenuItem.Checked
        Get
            Return m_Checked
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IPACTwareMenuItem.Enabled
        Get
            Return m_Enabled
        End Get
    End Property

    Public ReadOnly Property Icon As Icon Implements IPACTwareMenuItem.Icon
        Get
            Return m_Icon
        End Get
    End Property

    Public ReadOnly Property Parent As IPACTwareMenuItem Implements IPACTwareMenuItem.Parent
        Get
            Return m_Parent
        End Get
    End Property

    Public ReadOnly Property UiTyp As PWID.PACTwareEnumUserinterfaceType Implements IPACTwareMenuItem.UiTyp
        Get
            Return m_UiTyp
        End Get
    End Property

    Public ReadOnly Property UiTypInfo As String Implements IPACTwareMenuItem.UiTypInfo
        Get
            Return m_UiTypInfo
        End Get
    End Property

    ''' <summary>
    ''' Copies every argument unchanged, with no null or range checks. Because the fields are never
    ''' reassigned, showing a different checked or enabled state needs a new instance.
    ''' </summary>
    Public Sub New(caption As String, _
                   checked As Boolean, _
                   enabled As Boolean, _
                   icon As Icon, _
                   parent As IPACTwareMenuItem, _
                   uityp As PWID.PACTwareEnumUserinterfaceType, _
                   uitypinfo As String)
        m_Caption = caption
        m_Checked = checked
        m_Enabled = enabled
        m_Icon = icon
        m_Parent = parent
        m_UiTyp = uityp
        m_UiTypInfo = uitypinfo
    End Sub

End Class
