Option Explicit On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq

''' <summary>
''' Subclasses supply the wrapped XmlNode and its owning clsXmlDocument. Every element takes its
''' document and namespace manager from that owner, so all nodes share one prefix table.
''' </summary>
Public MustInherit Class clsXmlNode

    Protected MustOverride ReadOnly Property ParentDocument() As clsXmlDocument
    Protected MustOverride ReadOnly Property Node() As XmlNode

    Protected Sub New()
    End Sub

    Public Overridable ReadOnly Property Document() As XmlDocument
        Get
            Return ParentDocument.Document
        End Get
    End Property

    Protected Overridable ReadOnly Property NamespaceManager() As XmlNamespaceManager
        Get
            Return ParentDocument.NamespaceManager
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when nothing matches, but throws when the match is an attribute or text
    ''' node. Prefixes in xPath must first be registered through AddNamespace.
    ''' </summary>
    Public Function SelectElement(ByVal xPath As String) As clsXmlElement
        Dim selectedNode As XmlNode = Me.Node.SelectSingleNode(xPath, Me.NamespaceManager)
        If selectedNode Is Nothing Then Return Nothing
        If selectedNode.NodeType <> XmlNodeType.Element Then
            Throw New ApplicationException("The selected node is not an element." & vbNewLine & vbNewLine & xPath)
        End If
        Return New clsXmlElement(Me.ParentDocument, selectedNode)
    End Function

    ''' <summary>
    ''' Unlike SelectElement, matches that are not elements are dropped silently. New wrappers are
    ''' made each time the result is enumerated.
    ''' </summary>
    Public Function SelectElements(ByVal xPath As String) As IEnumerable(Of clsXmlElement)
        Return _
          From selectedNode As XmlNode In Me.Node.SelectNodes(xPath, Me.NamespaceManager) _
          Where selectedNode.NodeType = XmlNodeType.Element _
          Select New clsXmlElement(Me.ParentDocument, selectedNode)
    End Function

    ''' <summary>
    ''' A node that exists with empty text also returns "", so absent and empty cannot be told apart
    ''' here. SelectMaybeText keeps that difference.
    ''' </summary>
    Public Function SelectText(ByVal xPath As String, Optional ByVal defaultText As String = "") As String
        Dim selectedNode As XmlNode = Me.Node.SelectSingleNode(xPath, Me.NamespaceManager)
        Return If(selectedNode Is Nothing, defaultText, selectedNode.InnerText)
    End Function

    Public Function SelectMaybeText(ByVal xPath As String) As strMaybe(Of String)
        Dim selectedNode As XmlNode = Me.Node.SelectSingleNode(xPath, Me.NamespaceManager)
        ' Nothing is the unset maybe. A node that exists but is empty gives a set maybe holding
        ' "".
        Return If(selectedNode Is Nothing, Nothing, NewMaybe(selectedNode.InnerText))
    End Function

    Public Function NewElement(ByVal name As String, Optional ByVal namespaceURI As String = "") As clsXmlElement

        Return Me.NewTextElement(name, "", namespaceURI, False, True)

    End Function

    ''' <summary>
    ''' Returns Nothing only when createIfEmpty is False and text is empty. Without namespaceUri,
    ''' the new element takes the parent's prefix and namespace.
    ''' </summary>
    Public Function NewTextElement(ByVal name As String, ByVal text As String, Optional ByVal namespaceUri As String = "", Optional ByVal useCData As Boolean = False, Optional ByVal createIfEmpty As Boolean = True) As clsXmlElement
        'If createIfEmpty is false and text is Nothing or Null (in SQL speak), do nothing, so the element does not get created.

        If Not createIfEmpty AndAlso String.IsNullOrEmpty(text) Then Return Nothing

        Dim prefix As String = Node.Prefix, nsUri As String = Node.NamespaceURI
        If Not String.IsNullOrEmpty(namespaceUri) Then
            ' A URI never registered through AddNamespace finds no prefix.
            prefix = NamespaceManager.LookupPrefix(namespaceUri)
            nsUri = namespaceUri
        End If
        'If the tag is being inserted into a tag that has no child nodes...
        If Node.NodeType = XmlNodeType.Element AndAlso Not Node.HasChildNodes Then
            'After appending the first child node, separate each subsequent child node by a line 
            'and ensure the closing tag is also placed at the start of a new line.
            Node.AppendChild(Document.CreateWhitespace(vbNewLine))
        End If
        Dim element As XmlNode = Node.AppendChild(Document.CreateElement(prefix, name, nsUri))
        ' A CDATA section is added even for empty text, whereas the plain-text branch adds no
        ' child.
        If useCData Then
            'To escape something like HTML within the text _node.
            element.AppendChild(Document.CreateCDataSection(text))
        ElseIf Not String.IsNullOrEmpty(text) Then
            element.AppendChild(Document.CreateTextNode(text))
        End If

        ' A newline follows each new element. With the newline added before the first child, this
        ' puts every child on its own line, e.g. "<a>\n<b>x</b>\n</a>".
        Node.AppendChild(Document.CreateWhitespace(vbNewLine))
        Return New clsXmlElement(Me.ParentDocument, element)
    End Function

    Public ReadOnly Property NamespaceUri() As String
        Get
            Return Me.Node.NamespaceURI
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me.Node.LocalName
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return Me.Node.InnerText
        End Get
    End Property

    Public ReadOnly Property Xml() As String
        Get
            Return Me.Node.OuterXml
        End Get
    End Property

    ''' <summary>
    ''' This method is overridden to trap any coding errors, as use of ToString is dangerous for objects.
    ''' </summary>

    Public Overrides Function ToString() As String
        Throw New clsAssert("Do not use ToString for clsXmlNode objects. Use Xml property instead.")
    End Function

End Class
