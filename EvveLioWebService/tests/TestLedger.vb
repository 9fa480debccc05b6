Imports System.Data.SqlClient
Imports System.IO

' The services share module state (the open ledger), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh ledger on the SQL Server stand-in, made from the shipped schema with a test's own rows,
''' and the Data\01Test.dsn that points the service at it.
''' </summary>
Public Module TestLedger

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
        End Get
    End Property

    Public Function NewLedger(ParamArray rows() As String) As String
        Dim name As String = "T" & Guid.NewGuid().ToString("N")
        Execute("master", "CREATE DATABASE " & name)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "EvveLioWebService", "sql", "Ledger.sql"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Execute(name, File.ReadAllText(Path.Combine(folder, "EvveLioWebService", "sql", "Ledger.sql")))
        For Each sql As String In rows
            Execute(name, sql)
        Next

        ' The VB service looks in GetLedgersFolder, the C# one in BaseDirectory\Data: the same folder
        ' under ASP.NET, whose BaseDirectory ends in a separator, but not under the test host.
        For Each data As String In {GetLedgersFolder(), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")}
            Directory.CreateDirectory(data)
            For Each dsn As String In Directory.GetFiles(data, "*.dsn")
                File.Delete(dsn)
            Next
            File.WriteAllText(Path.Combine(data, "01Test.dsn"), String.Join(vbCrLf, "[ODBC]", "DRIVER=SQL Server", "SERVER=" & Server, "Database=" & name, "UID=test", "PWD=test", ""))
        Next
        Return name
    End Function

    Public Sub Execute(database As String, sql As String, ParamArray parameters() As SqlParameter)
        Using connection As New SqlConnection(ConnectionString(database)), command As New SqlCommand(sql, connection)
            command.Parameters.AddRange(parameters)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(database As String, sql As String) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, ConnectionString(database))
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Private Function ConnectionString(database As String) As String
        Return "Address=" & Server & ";Database=" & database & ";User ID=test;Password=test"
    End Function

    Public Function Text(document As XmlDocument, name As String) As String
        Dim node As XmlNode = document.SelectSingleNode("//*[local-name()='" & name & "']")
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

End Module
