''' <summary>
''' Holds a device variant's name, info and order code for PWID.IPACTwareDeviceVariant. The Friend
''' constructor sets all three once, so instances are created only inside this assembly, and the
''' read-only properties return the values as given. The constructor takes name first, then info,
''' then order code, which differs from the order the fields are declared in, so callers must pass
''' name first.
''' </summary>
Public Class clsDeviceVariant

  Inherits PWUtil4.clsPWBaseNoDispose

  Implements PWID.IPACTwareDeviceVariant

  '******************************************************************************************
  'class name:    clsDevicevariant
  '
  'descrpiption:  enthält die Zuordnung einer Devicevariante zu einem Typicalbaum und seine Devicevariants
  '
  'Language:      english
  '******************************************************************************************

  Private m_Info As String
  Private m_Name As String
  Private m_OrderCode As String

  Public ReadOnly Property Info() As String Implements PWID.IPACTwareDeviceVariant.Info
    Get
      Return m_Info
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements PWID.IPACTwareDeviceVariant.Name
    Get
      Return m_Name
    End Get
  End Property

  Public ReadOnly Property OrderCode() As String Implements PWID.IPACTwareDeviceVariant.OrderCode
    Get
      Return m_OrderCode
    End Get
  End Property


  Friend Sub New(ByVal name As String, ByVal info As String, ByVal ordercode As String)

    MyBase.New()

    m_Info = info
    m_Name = name
    m_OrderCode = ordercode

  End Sub

End Class
