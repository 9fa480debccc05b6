' Wraps one XmlNode together with the clsXmlDocument it came from, so inherited members use that
' document's XmlDocument and namespace manager. The constructor is Friend, so instances are
' created by the document and by the clsXmlNode selection and creation methods. NewAttribute,
' InsertElement, Clear and SetText change the wrapped node in place.
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq

''' <summary>
''' Presents a simplified view of XmlNode.
''' The underlying XmlNode cannot be accessed from clsXmlElement.
''' </summary>

Public NotInheritable Class clsXmlElement
    Inherits clsXmlNode

    Private ReadOnly mParentDocument As clsXmlDocument
    Private ReadOnly mNode As XmlNode

    Friend Sub New(ByVal parentDocument As clsXmlDocument, ByVal node As XmlNode)
        mParentDocument = parentDocument
        mNode = node
    End Sub

    Public ReadOnly Property Myself() As clsXmlElement
        Get
            Return Me
        End Get
    End Property

    Public Sub NewAttribute(ByVal name As String, ByVal text As String, Optional ByVal namespaceURI As String = "")

        'Do not add a null or blank attribute.

        If String.IsNullOrEmpty(text) Then Return

        Dim prefix As String = "", nsUri As String = ""
        If Not String.IsNullOrEmpty(namespaceURI) Then
            ' The prefix comes from namespaces registered on the owning document through
            ' AddNamespace.
            prefix = Me.NamespaceManager.LookupPrefix(namespaceURI)
            nsUri = namespaceURI
        End If
        ' Attributes.Append removes any existing attribute with the same name first, so calling
        ' NewAttribute twice with one name keeps only the second value.
        Dim attribute As XmlAttribute = Me.Node.Attributes.Append(Me.Document.CreateAttribute(prefix, name, nsUri))
        attribute.Value = text

    End Sub

    Public Sub InsertElement(ByVal element As clsXmlElement)
        ' ImportNode makes a deep copy owned by this document, so the source element stays where
        ' it was and later changes to it do not show here.
        Me.Node.AppendChild(Me.Document.ImportNode(element.Node, True))
    End Sub

    Public Sub Clear()
        ' The children are copied to a list first, because removing nodes from the live ChildNodes
        ' list while iterating it would skip some of them.
        For Each childNode As XmlNode In Me.Node.ChildNodes.Cast(Of XmlNode).ToList
            Me.Node.RemoveChild(childNode)
        Next
    End Sub

    Public Sub SetText(ByVal text As String, Optional ByVal useCData As Boolean = False)
        Clear()
        ' After Clear there are no children, so empty text leaves the element with no text node,
        ' serialised as <a /> rather than <a></a>.
        If Not Me.Node.HasChildNodes AndAlso String.IsNullOrEmpty(text) Then Return
        If useCData Then
            'To escape something like HTML within the text _node.
            Me.Node.AppendChild(Document.CreateCDataSection(text))
        Else
            Me.Node.AppendChild(Document.CreateTextNode(text))
        End If


    End Sub

    Protected Overrides ReadOnly Property ParentDocument() As clsXmlDocument
        Get
            Return mParentDocument
        End Get
    End Property

    Protected Overrides ReadOnly Property Node() As XmlNode
        Get
            Return mNode
        End Get
    End Property

End Class
