Option Strict On
Option Explicit On

''' <summary>
''' beschreibt einen Namespace für clsXml
''' </summary>
''' <remarks></remarks>
Public Class clsXmlNamespaceDesc
    ''' <summary>
    ''' Immutable prefix/URL pair. clsXml registers the prefix for the URL and compares URLs to skip
    ''' root declarations that are already listed.
    ''' </summary>
    Private m_NamespaceUrl As String
    Private m_Prefix As String

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="prefix">Namespace-Prefix</param>
    ''' <param name="namespaceurl">URL des Namespace</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal prefix As String, ByVal namespaceurl As String)
        m_NamespaceUrl = namespaceurl
        ' Neither value is checked here. An empty or Nothing prefix only fails when clsXml adds it
        ' to the namespace manager.
        m_Prefix = prefix
    End Sub
    ''' <summary>
    ''' URL des Namespace
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NamespaceUrl() As String
        Get
            Return m_NamespaceUrl
        End Get
    End Property
    ''' <summary>
    ''' Prefix des Namespace
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Prefix() As String
        Get
            Return m_Prefix
        End Get
    End Property
End Class
