' Pairs an XML document with its response type; only derived classes can construct it, and only
' the document is exposed.
Imports System.Web
Imports System.Xml

Public Class clsXmlResponse

  Private mXml As clsXmlDocument
  Private mResponseType As ResponseType

  Protected Sub New(type As ResponseType, xml As clsXmlDocument)
    Me.mXml = xml
    Me.mResponseType = type
  End Sub

  Public ReadOnly Property Xml() As clsXmlDocument
    Get
      Return Me.mXml
    End Get
  End Property
End Class
