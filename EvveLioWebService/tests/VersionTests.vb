''' <summary>
''' Checks that EvvelioWebServiceVersion returns an XML document rooted at EvveLio that carries
''' version 4.2.14, and that EvveLioNowWebServiceVersion returns 2.3.
''' </summary>
Public Class VersionTests

    <Fact>
    Public Sub EvvelioWebServiceVersionAnswersTheVersionXml()
        Dim version As XmlDocument = New EvveLioWebService().EvvelioWebServiceVersion()
        Assert.Equal("EvveLio", version.DocumentElement.Name)
        Assert.Equal("4.2.14", Text(version, "WebServiceVersion"))
    End Sub

    <Fact>
    Public Sub EvveLioNowWebServiceVersionHandsOnToTheQueryService()
        Assert.Equal("2.3", New EvveLioWebService().EvveLioNowWebServiceVersion())
    End Sub

End Class
