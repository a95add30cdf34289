''' <summary>
''' Read-only description of one dataset format. All values are fixed by the Friend constructor, so
''' only this assembly can create instances.
''' </summary>
Public Class clsDatasetFormat

  Inherits PWUtil4.clsPWBaseNoDispose

  Implements PWID.IPACTwareDatasetFormat

  '******************************************************************************************
  'class name:    clsDataSetFormat
  '
  'descrpiption:  enthält den Zugriff auf 1 Datenset Format
  '
  'Language:      english
  '******************************************************************************************

  Private m_FullySupported As Boolean       ' True only if all datasets are supported by document
  Private m_Id As String                                       ' Technical id of dataset, also used as key in the collection
  Private m_Description As String                              ' Human readable description

  ''' <summary>
  ''' Taken unchanged from the constructor. Nothing here works it out from the datasets themselves.
  ''' </summary>
  Public ReadOnly Property FullySupported() As Boolean Implements PWID.IPACTwareDatasetFormat.FullySupported
    Get
      Return m_FullySupported
    End Get
  End Property

  Public ReadOnly Property Id() As String Implements PWID.IPACTwareDatasetFormat.Id
    Get
      Return m_Id
    End Get
  End Property

  Public ReadOnly Property Description() As String Implements PWID.IPACTwareDatasetFormat.Description
    Get
      Return m_Description
    End Get
  End Property

  ''' <summary>
  ''' Constructor called from clsProject to initialize all properties
  ''' </summary>
  Friend Sub New(ByVal fullysupported As Boolean, ByVal id As String, ByVal description As String)

    MyBase.New()

    m_FullySupported = fullysupported
    m_Id = id
    m_Description = description

  End Sub

End Class
