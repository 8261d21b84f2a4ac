Imports System.Web
Imports AutoprovLibs.v2
Imports HelpersTerziusPublic
Imports MySqlConnector

''' <summary>
''' The web host's part, done once for all tests: an HttpContext with its application state, the
''' C:\NinjaAutoprovAppData folder, a fresh database made from Schema.sql, the configuration holding
''' its connection, and SQL2's connections from ConvertDbConnections.
''' </summary>
Public Class Host
    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("AUTOPROV_TEST_DB"), "Server=localhost;Database=autoprov_test;User ID=autoprov;Password=autoprov")
    Public ReadOnly Context As HttpContext

    Public Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", Environment.CurrentDirectory & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Context = New HttpContext(New Hosting.SimpleWorkerRequest("", "", IO.TextWriter.Null))
        IO.Directory.CreateDirectory("C:\NinjaAutoprovAppData")

        Dim server As New MySqlConnectionStringBuilder(ConnectionString)
        Dim database = server.Database
        server.Database = ""
        Using cn As New MySqlConnection(server.ConnectionString)
            cn.Open()
            Call New MySqlCommand($"DROP DATABASE IF EXISTS `{database}`; CREATE DATABASE `{database}`; USE `{database}`; {IO.File.ReadAllText("Schema.sql")}", cn).ExecuteNonQuery()
        End Using

        HttpContext.Current = Context
        Config.SaveConfig(NewConfig())
        SQL2.Connections = Config.GenericConverters.ConvertDbConnections(True)
    End Sub

    ''' <summary>
    ''' A configuration holding the test database's connection.
    ''' </summary>
    Public Shared Function NewConfig() As Structures.Config
        Dim config As New Structures.Config
        config.dbConnections.Add(New Structures.Config.dbConnection With {.Index = 0, .ID = "main", .ConnectionString = ConnectionString})
        Return config
    End Function

    ''' <summary>
    ''' Runs <paramref name="sql"/> on the test database, with values(i) as the parameter @i.
    ''' </summary>
    Public Shared Sub Db(sql As String, ParamArray values As Object())
        Using cn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue($"@{i}", values(i))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of Host)
End Class

''' <summary>
''' Tests that run in the host: each makes the host's context the current one on its own thread.
''' </summary>
<Collection("Host")>
Public MustInherit Class HostTests
    Public Sub New(host As Host)
        HttpContext.Current = host.Context
    End Sub
End Class
