''' <summary>
''' Pairs a Protid string with a data string, both fixed by the public constructor and read back
''' unchanged through read-only properties, without any check for empty, null or duplicate values.
''' </summary>
Public Class clsDeviceIdentification


  '******************************************************************************************
  'class name:    clsDeviceIdentification
  '
  'descrpiption:  enthält 1 device identifikation
  '
  'Language:      english
  '******************************************************************************************

  Private m_Protid As String
  Private m_Data As String

  Public ReadOnly Property Protid() As String
    Get
      Return m_Protid
    End Get
  End Property

  Public ReadOnly Property Data() As String
    Get
      Return m_Data
    End Get
  End Property


  Public Sub New(ByVal protid As String, ByVal data As String)

    MyBase.New()
    m_Protid = protid
    m_Data = data

  End Sub
End Class
