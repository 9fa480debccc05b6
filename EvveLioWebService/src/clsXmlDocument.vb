' Wraps a System.Xml XmlDocument as the root of the clsXmlNode tree, loaded from a stream, a file,
' a string or nothing at all. The private constructor uses the first source present, in the order
' stream, file path, text. With no source it builds a new document holding only an XML declaration
' and a newline. Stream and file loads go through a reader that prohibits DTDs and drops comments,
' processing instructions and whitespace. Malformed input from any source becomes an
' ApplicationException carrying the parser message. Elements reach this document's single
' namespace manager through ParentDocument, so prefixes added by AddNamespace apply to their later
' XPath queries and element creation.
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath
Imports System.IO

Public NotInheritable Class clsXmlDocument
    Inherits clsXmlNode

    Private ReadOnly mDocument As XmlDocument
    Private ReadOnly mNamespaceManager As XmlNamespaceManager

    ''' <summary>
    ''' An empty path falls through to the new-document branch, so FromFile("") returns an empty
    ''' document rather than failing.
    ''' </summary>
    Public Shared Function FromFile(ByVal filePath As String) As clsXmlDocument
        Return New clsXmlDocument(Nothing, filePath, "")
    End Function

    Public Shared Function FromText(ByVal text As String) As clsXmlDocument
        Return New clsXmlDocument(Nothing, "", text)
    End Function

    Public Shared Function FromStream(ByVal stream As Stream) As clsXmlDocument
        Return New clsXmlDocument(stream, "", "")
    End Function

    Public Shared Function FromBytes(ByVal bytes As Byte()) As clsXmlDocument
        ' The constructor reads the stream to the end before returning, so disposing it here
        ' afterwards is harmless.
        Using stream As New MemoryStream(bytes)
            Return FromStream(stream)
        End Using
    End Function

    Public Sub New()
        Me.New(Nothing, "", "")
    End Sub

    Private Shared Function GetXmlReaderSettings() As XmlReaderSettings
        Dim xmlReaderSettings As New XmlReaderSettings
        With xmlReaderSettings
            .ConformanceLevel = ConformanceLevel.Document
            ' A document containing a DTD raises XmlException and is reported as not well formed.
            .ProhibitDtd = True
            .IgnoreComments = True
            .IgnoreProcessingInstructions = True
            .IgnoreWhitespace = True
        End With
        Return xmlReaderSettings
    End Function

    Private Sub New(ByVal stream As Stream, ByVal filePath As String, ByVal text As String)
        Try
            If stream IsNot Nothing Then
                Using r As XmlReader = XmlReader.Create(stream, GetXmlReaderSettings)
                    mDocument = New XmlDocument
                    mDocument.Load(r)
                End Using
            ElseIf Not String.IsNullOrEmpty(filePath) Then
                Using r As XmlReader = XmlReader.Create(filePath, GetXmlReaderSettings)
                    mDocument = New XmlDocument
                    mDocument.Load(r)
                End Using
            ElseIf Not String.IsNullOrEmpty(text) Then
                mDocument = New XmlDocument
                ' Text goes through InnerXml rather than the reader, so comments and processing
                ' instructions in it are kept.
                mDocument.InnerXml = text
            End If
        Catch x As XmlException
            Throw New ApplicationException("The XML is not well formed." & vbNewLine & vbNewLine & x.Message, x)
        End Try

        ' Reached from the parameterless constructor and whenever path and text are empty, for
        ' example FromText("").
        If mDocument Is Nothing Then
            mDocument = New XmlDocument()
            mDocument.PreserveWhitespace = True
            InsertXmlDeclaration()
        End If
        mNamespaceManager = New XmlNamespaceManager(mDocument.NameTable)
    End Sub

    Private Sub InsertXmlDeclaration()
        ' Add the XML declaration to an XML document ready for saving.
        mDocument.AppendChild(mDocument.CreateXmlDeclaration("1.0", "", ""))
        mDocument.AppendChild(mDocument.CreateWhitespace(vbNewLine))
    End Sub

    Public Function Encoding() As System.Text.Encoding
        Return System.Text.Encoding.UTF8
    End Function

    Public Sub AddNamespace(ByVal prefix As String, ByVal uri As String)
        mNamespaceManager.AddNamespace(prefix, uri)
    End Sub

    Public Sub Save(ByVal filePath As String)
        ' WriteAllText with no encoding writes UTF-8, which matches Encoding; the declaration
        ' itself names no encoding.
        IO.File.WriteAllText(filePath, Me.Xml)
    End Sub

    Public ReadOnly Property DocumentElement() As clsXmlElement
        Get
            ' Each call builds a new wrapper. On a document with no root element, DocumentElement
            ' is Nothing, so the wrapper holds Nothing.
            Return New clsXmlElement(Me, mDocument.DocumentElement)
        End Get
    End Property

    Protected Overrides ReadOnly Property ParentDocument() As clsXmlDocument
        Get
            Return Me
        End Get
    End Property

    Protected Overrides ReadOnly Property Node() As XmlNode
        Get
            Return mDocument
        End Get
    End Property

    Public Overrides ReadOnly Property Document() As XmlDocument
        Get
            Return mDocument
        End Get
    End Property

    Protected Overrides ReadOnly Property NamespaceManager() As XmlNamespaceManager
        Get
            Return mNamespaceManager
        End Get
    End Property

End Class
