''' <summary>
''' Holds the attributes of one document entry and exposes them through PWID.IPACTwareDocument: its
''' classification, an executable with parameter, a file, help, label, language id and URL. All
''' eight values are set together by the Friend constructor, so only code inside this assembly can
''' create an instance. The read-only properties return each value exactly as passed, with no check
''' for empty or null strings. The language id is held as a Long. Nothing in the class changes a
''' value after construction, so different data needs a new instance.
''' </summary>
Public Class clsDocument
  Inherits PWUtil4.clsPWBaseNoDispose
  Implements PWID.IPACTwareDocument


  '******************************************************************************************
  'class name:    clsDocument
  '
  'descrpiption:  enthält 1 Gerätedokhandler Document
  '
  'Language:      english
  '******************************************************************************************

  Private m_Classification As PWID.PACTwareEnumDocumentClassification
  Private m_Exe As String
  Private m_ExeParameter As String
  Private m_File As String
  Private m_Help As String
  Private m_Label As String
  Private m_LanguageId As Long
  Private m_Url As String

    ''' <summary>
    ''' Get the classification of the document
    ''' </summary>
    Public ReadOnly Property Classification() As PWID.PACTwareEnumDocumentClassification Implements PWID.IPACTwareDocument.Classification
    Get
      Return m_Classification
    End Get
  End Property

  Public ReadOnly Property Exe() As String Implements PWID.IPACTwareDocument.Exe
    Get
      Return m_Exe
    End Get
  End Property

  Public ReadOnly Property ExeParameter() As String Implements PWID.IPACTwareDocument.ExeParameter
    Get
      Return m_ExeParameter
    End Get
  End Property

  Public ReadOnly Property File() As String Implements PWID.IPACTwareDocument.File
    Get
      Return m_File
    End Get
  End Property

  Public ReadOnly Property Help() As String Implements PWID.IPACTwareDocument.Help
    Get
      Return m_Help
    End Get
  End Property

  Public ReadOnly Property Label() As String Implements PWID.IPACTwareDocument.Label
    Get
      Return m_Label
    End Get
  End Property


  Public ReadOnly Property LanguageId() As Long Implements PWID.IPACTwareDocument.LanguageId
    Get
      Return m_LanguageId
    End Get
  End Property

  Public ReadOnly Property Url() As String Implements PWID.IPACTwareDocument.Url
    Get
      Return m_Url
    End Get
  End Property

  Friend Sub New(ByVal classification As PWID.PACTwareEnumDocumentClassification, ByVal exe As String, ByVal exeparameter As String, ByVal file As String, ByVal help As String, ByVal label As String, ByVal languageid As Long, ByVal url As String)

    MyBase.New()

    m_Classification = classification
    m_Exe = exe
    m_ExeParameter = exeparameter
    m_File = file
    m_Help = help
    m_Label = label
    m_LanguageId = languageid
    m_Url = url

  End Sub

End Class
