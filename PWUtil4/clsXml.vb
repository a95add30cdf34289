Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Basisklasse für XML-Daten
''' </summary>
''' <remarks></remarks>
Public Class clsXml
    Inherits XmlDocument

    ''' <summary>
    ''' Built only when XmlStream is set. Until then it is Nothing, and queries run without
    ''' namespace prefixes.
    ''' </summary>
    Private m_Namespace As XmlNamespaceManager
    ''' <summary>
    ''' Namespaces given by the caller. They are registered before the ones declared on the root
    ''' element.
    ''' </summary>
    Private m_NamespaceList As List(Of clsXmlNamespaceDesc) = Nothing

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="namespacelist">Ressource mit der Liste von NAmespace-Deklarationen</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal namespacelist As List(Of clsXmlNamespaceDesc))
        MyBase.New()
        m_NamespaceList = namespacelist
    End Sub
    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="prefix">Prefix des ersten Namespace</param>
    ''' <param name="namespaceurl">URL des ersten Namespace</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal prefix As String, ByVal namespaceurl As String)
        MyBase.New()
        m_NamespaceList = New List(Of clsXmlNamespaceDesc)
        m_NamespaceList.Add(New clsXmlNamespaceDesc(prefix, namespaceurl))
    End Sub
    ''' <summary>
    ''' Manager für die IAlle Namespaces
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NamespaceManager() As XmlNamespaceManager
        Get
            Return m_Namespace
        End Get
    End Property
    ''' <summary>
    ''' setzt den XML-Stream und bestimmt die Namespaces
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    WriteOnly Property XmlStream() As String
        Set(ByVal value As String)
            ' LoadXml throws on malformed input before the manager is rebuilt, so in that case the
            ' previous manager stays in place.
            Dim att As XmlAttribute
            Dim namespaceid As String
            Dim ns As String

            '**** load data
            LoadXml(value)

            '*** create Namespace
            m_Namespace = New XmlNamespaceManager(NameTable)
            ' Caller-supplied prefixes come first, so their URLs take precedence over root
            ' declarations below.
            If m_NamespaceList IsNot Nothing Then
                For Each desc As clsXmlNamespaceDesc In m_NamespaceList
                    m_Namespace.AddNamespace(desc.Prefix, desc.NamespaceUrl)
                Next
            End If
            ' Only declarations on the root element are registered; those on nested elements are
            ' not.
            For i As Integer = 0 To DocumentElement.Attributes.Count - 1
                att = CType(DocumentElement.Attributes.Item(i), XmlAttribute)
                namespaceid = att.Name
                ' XPath cannot address a default namespace without a prefix, so it gets the prefix
                ' "x". For example, with <root xmlns="urn:a"> the query is "/x:root".
                If namespaceid = "xmlns" Then
                    namespaceid = "x"
                Else
                    ' An attribute that is not an "xmlns:" declaration keeps its name unchanged
                    ' and is therefore skipped.
                    ns = namespaceid
                    namespaceid = namespaceid.Replace("xmlns:", "")
                    If namespaceid = ns Then
                        namespaceid = ""
                    End If
                End If
                ' A URL that is already in the caller list is skipped, so it keeps the caller's
                ' prefix.
                If namespaceid <> "" AndAlso m_NamespaceList IsNot Nothing Then
                    For Each desc As clsXmlNamespaceDesc In m_NamespaceList
                        If desc.NamespaceUrl = att.Value Then
                            namespaceid = ""
                            Exit For
                        End If
                    Next
                End If
                If namespaceid <> "" Then
                    m_Namespace.AddNamespace(namespaceid, att.Value)
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' erzeugt ein neues Element und hängt es an ein Parent-Elemnt oder das Dokument
    ''' </summary>
    ''' <param name="parent">Parent-Element oder Dokument</param>
    ''' <param name="name">Name der Element</param>
    ''' <returns>Resultat-Element</returns>
    ''' <remarks></remarks>
    Public Function AddElement(ByVal parent As Object, ByVal name As String) As XmlElement
        Dim element As XmlElement

        ' parent may be Nothing, which leaves the element detached. Otherwise it must be an
        ' XmlElement or an XmlDocument, or the cast throws.
        element = CreateElement(name)
        If parent IsNot Nothing Then
            If TypeOf parent Is XmlElement Then
                CType(parent, XmlElement).AppendChild(element)
            Else
                CType(parent, XmlDocument).AppendChild(element)
            End If
        End If
        Return element
    End Function
    ''' <summary>
    ''' Erzeugt ein neues Attribut und fügt es in ien Element ein
    ''' </summary>
    ''' <param name="element">Ziel-Element</param>
    ''' <param name="name">Name des Attributes</param>
    ''' <param name="data">Wert des Atttributes</param>
    ''' <returns>Attribut</returns>
    ''' <remarks></remarks>
    Public Function AddAttribute(ByVal element As XmlElement, ByVal name As String, ByVal data As String) As XmlAttribute
        Dim att As XmlAttribute
        ' With element Nothing, the attribute is returned unattached.
        att = CreateAttribute(name)
        att.Value = data
        If element IsNot Nothing Then
            element.Attributes.Append(att)
        End If
        Return att
    End Function
    ''' <summary>
    ''' Selektion eines Knotens ab Basis
    ''' </summary>
    ''' <param name="xpath">Path zum Knoten (mit Namespaces)</param>
    ''' <returns>Knoten</returns>
    ''' <remarks></remarks>
    Public Overloads Function SelectSingleNode(ByVal xpath As String) As XmlNode
        ' Shadows the base method so that prefixed paths resolve through the manager once
        ' XmlStream has been set.
        If m_Namespace IsNot Nothing Then
            Return MyBase.SelectSingleNode(xpath, m_Namespace)
        Else
            Return MyBase.SelectSingleNode(xpath)
        End If
    End Function
    ''' <summary>
    ''' Sucht das erste Element ab Rootnode mit dem Path
    ''' </summary>
    ''' <param name="Path">SearchString</param>
    ''' <param name="rootnode">Wurzelknoten (default=Basis)</param>
    ''' <returns>erstes passendes Element oder nothing</returns>
    ''' <remarks></remarks>
    Public Function GetFirstElement(ByVal Path As String, Optional ByVal rootnode As XmlElement = Nothing) As XmlElement
        ' An empty Path returns rootnode itself, which is Nothing when no root is given. An XPath
        ' error or a match that is not an element yields Nothing instead of an exception.
        Try

            If Path = "" Then
                Return rootnode
            ElseIf rootnode Is Nothing Then
                Return CType(SelectSingleNode(Path), XmlElement)
            Else
                If m_Namespace IsNot Nothing Then
                    Return CType(rootnode.SelectSingleNode(Path, m_Namespace), XmlElement)
                Else
                    Return CType(rootnode.SelectSingleNode(Path, m_Namespace), XmlElement)
                End If
            End If

        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' liefert von rootnode ab alle Elemente, die das Attribut Item mit dem wert "data)
    ''' haben
    ''' </summary>
    ''' <param name="Item">Name des Attributes</param>
    ''' <param name="data">Attributwert</param>
    ''' <returns>node-liste</returns>
    ''' <remarks></remarks>
    Public Function FindElements(ByVal Item As String, ByVal data As String) As XmlNodeList
        Return DocumentElement.GetElementsByTagName(Item)
    End Function
    ''' <summary>
    ''' liefert das nächste nicht-#text-Element nach "element"
    ''' </summary>
    ''' <param name="element">Element</param>
    ''' <returns>nächstes element oder nothing</returns>
    ''' <remarks></remarks>
    Public Function GetNextElement(ByVal element As XmlElement) As XmlElement
        Dim n As XmlNode
        ' Text, comment and whitespace siblings are skipped. The result is Nothing when no element
        ' follows. element must not be Nothing.
        n = element.NextSibling
        Do While Not n Is Nothing
            If n.NodeType = XmlNodeType.Element Then
                Exit Do
            Else
                n = n.NextSibling
            End If
        Loop
        Return CType(n, XmlElement)
    End Function
    ''' <summary>
    ''' liefert das erste nicht-#text-Child von "element"
    ''' </summary>
    ''' <param name="element">Element</param>
    ''' <returns>erstes child-element oder nothing</returns>
    ''' <remarks></remarks>
    Public Function GetFirstChildElement(ByVal element As XmlElement) As XmlElement
        Dim n As XmlNode
        ' Non-element children are skipped. The result is Nothing when element has no child
        ' element.
        n = element.FirstChild
        While Not n Is Nothing
            If n.NodeType = XmlNodeType.Element Then
                Exit While
            Else
                n = n.NextSibling
            End If
        End While
        Return CType(n, XmlElement)
    End Function
    ''' <summary>
    ''' liefert die Information für das Item in der Liste ab rootnode oder default
    ''' </summary>
    ''' <param name="Item">Suchstring</param>
    ''' <param name="rootnode">Wurzelknoten für die Suche (default = Basis)</param>
    ''' <param name="defval">Defaultwert</param>
    ''' <returns>Attributwert</returns>
    ''' <remarks></remarks>
    Public Function GetInformation(ByVal Item As String, Optional ByVal rootnode As XmlElement = Nothing, Optional ByVal defval As String = "") As String
        Dim attributeName As String
        Dim path As String
        Dim retval As String

        retval = ""
        ' The path part of Item selects the element, and the remaining name is the attribute read
        ' from it. A trailing "/" is removed because XPath does not accept it.
        path = clsFile.GetPath(Item)
        If Microsoft.VisualBasic.Right(path, 1) = "/" Then
            path = Left(path, Len(path) - 1)
        End If
        attributeName = clsFile.StripPath(Item)
        Dim element As XmlElement
        element = Nothing
        ' Without a path, the attribute is read from rootnode or else from the document element.
        ' Unlike GetFirstElement, an invalid XPath or a non-element match throws here.
        If path <> "" Then
            If rootnode IsNot Nothing Then
                If m_Namespace IsNot Nothing Then
                    element = CType(rootnode.SelectSingleNode(path, m_Namespace), XmlElement)
                Else
                    element = CType(rootnode.SelectSingleNode(path), XmlElement)
                End If
            Else
                element = CType(SelectSingleNode(path), XmlElement)
            End If
        Else
            If rootnode Is Nothing Then
                element = Me.DocumentElement
            Else
                element = rootnode
            End If
        End If
        ' A missing element gives defval.
        If element IsNot Nothing Then
            retval = GetInformationByElement(element, attributeName, defval)
        Else
            retval = defval
        End If
        Return retval
    End Function
    ''' <summary>
    ''' extrahiert einen Attributwert aus einem Element, mit default
    ''' </summary>
    ''' <param name="element">Element</param>
    ''' <param name="Item">Attributname</param>
    ''' <param name="defval">default</param>
    ''' <returns>Attributwert</returns>
    ''' <remarks></remarks>
    Public Function GetInformationByElement(ByVal element As XmlElement, ByVal Item As String, Optional ByVal defval As String = "") As String
        Dim att As XmlAttribute
        Dim rval As String
        rval = defval
        If Not element Is Nothing Then
            ' A missing attribute gives defval, while a present but empty attribute gives "".
            att = CType(element.Attributes.GetNamedItem(Item), XmlAttribute)
            If Not att Is Nothing Then
                Try
                    rval = att.Value
                Catch
                End Try
            End If
        End If
        Return rval
    End Function
    ''' <summary>
    ''' Holt den Inhalt eines Elements ab rootnode durch einen Path in
    ''' das Element gefunden wird.
    ''' </summary>
    ''' <param name="Path">Pathstring</param>
    ''' <param name="rootnode">WUrzelknoten für die Suche</param>
    ''' <param name="defval">Defaultwert</param>
    ''' <returns>ELemnetinhalt</returns>
    ''' <remarks></remarks>
    Public Function GetElementValue(ByVal Path As String, Optional ByVal rootnode As XmlElement = Nothing, Optional ByVal defval As String = "") As String
        Dim rval As String
        Dim element As XmlElement
        rval = defval
        ' No match or a failing XPath leaves defval.
        element = GetFirstElement(Path, rootnode)
        If Not element Is Nothing Then
            Try
                rval = element.InnerText
            Catch
            End Try
        End If
        Return rval
    End Function
End Class
