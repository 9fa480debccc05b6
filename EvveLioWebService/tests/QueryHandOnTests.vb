Imports EvveLioNowClientWebService.EntityLayer

Public Class QueryHandOnTests

    <Fact>
    Public Sub ExecuteNonQueriesAndExecuteQueryHandOnAgainstTheServicesOwnLedgers()
        NewLedger()
        Dim service As New EvveLioWebService()
        Dim insert As New EvveLioNowClientWebService.WebServiceParameterizedSql With {
            .Sql = "INSERT INTO SystemOption (OptionName, OptionValue) VALUES (@name, 'x')",
            .Parameters = New List(Of ParameterInformation) From {New ParameterInformation With {.ParameterName = "@name", .DBType = DbType.String, .ParameterValue = "BROKERNAME"}}}
        ' Requests and answers travel as serialized strings: the WebServiceNonQuery is serialized
        ' and handed to ExecuteNonQueries, and the reply is deserialized into QueryResults, whose
        ' Error stays Nothing on success. DsnName 01Test matches the dsn file that NewLedger
        ' writes.
        Dim written = EvveLioNowClientWebService.GenericSerializer.Deserialize(Of QueryResults)(service.ExecuteNonQueries(
            EvveLioNowClientWebService.GenericSerializer.Serialize(New EvveLioNowClientWebService.WebServiceNonQuery With {.DsnName = "01Test", .Sqls = New List(Of EvveLioNowClientWebService.WebServiceParameterizedSql) From {insert}})))
        Assert.Null(written.Error)

        ' ExecuteQuery reads back through the same DSN with an empty parameter list, and the test
        ' expects the first row to be the option written above.
        Dim read = EvveLioNowClientWebService.GenericSerializer.Deserialize(Of QueryResults)(service.ExecuteQuery(
            EvveLioNowClientWebService.GenericSerializer.Serialize(New EvveLioNowClientWebService.WebServiceQuery With {.DsnName = "01Test",
                .Sql = New EvveLioNowClientWebService.WebServiceParameterizedSql With {.Sql = "SELECT OptionName, OptionValue FROM SystemOption", .Parameters = New List(Of ParameterInformation)}})))
        Assert.Equal("BROKERNAME", read.DataTable.Rows(0)("OptionName"))
        Assert.Equal("x", read.DataTable.Rows(0)("OptionValue"))
    End Sub

End Class
