Imports AutoprovLibs.v2
Imports HelpersTerziusPublic

''' <summary>
''' Checks how Config stores and caches the settings. SaveConfig writes the XML file and makes the
''' saved object the cached one. GetConfig returns that cache unless told to reread the file, backs
''' up the first file it reads, and retries and logs when the file is missing. Every test shares the
''' host fixture's one config file.
''' </summary>
Public Class ConfigTests
    Inherits HostTests

    ''' <summary>
    ''' Taken from Config itself, so the tests edit the same file that GetConfig reads.
    ''' </summary>
    Private ReadOnly configPath As String = Config.GetConfigFilePath()
    ''' <summary>
    ''' GetConfig writes its backup here; the backup test expects it to hold the first file read.
    ''' </summary>
    Private ReadOnly backupPath As String = "C:\NinjaAutoprovAppData\config.bkp.ini"

    Public Sub New(host As Host)
        MyBase.New(host)
    End Sub

    <Fact>
    Public Sub SaveConfig_WritesTheFileAsXmlAndCachesIt()
        Dim saved = Host.NewConfig()
        saved.PollCounterTimer = 120

        Assert.True(Config.SaveConfig(saved))

        Dim xml As New System.Xml.XmlDocument
        xml.LoadXml(IO.File.ReadAllText(configPath))
        Assert.Equal("NinjaAutoprov", xml.DocumentElement.Name)
        Assert.Equal("120", xml.DocumentElement("PollCounterTimer").InnerText)
        ' Assert.Same proves the cache holds the saved instance itself, so an unforced GetConfig
        ' does no file read.
        Assert.Same(saved, Config.GetConfig(False, 0))
    End Sub

    <Fact>
    Public Sub GetConfig_ReturnsTheCachedConfigUnlessForcedToReadTheFile()
        Dim cached = Host.NewConfig()
        Config.SaveConfig(cached)
        ' The new config's timer serializes as 0, so rewriting it to 77 on disk makes a stale
        ' cache and a forced read give different values.
        IO.File.WriteAllText(configPath, IO.File.ReadAllText(configPath).Replace("<PollCounterTimer>0<", "<PollCounterTimer>77<"))

        Assert.Same(cached, Config.GetConfig(False, 0))
        Dim read = Config.GetConfig(True, 0)
        Assert.Equal(77, read.PollCounterTimer)
        Assert.Equal(Host.ConnectionString, read.dbConnections(0).ConnectionString)
        ' A forced read replaces the cache with the object it just built.
        Assert.Same(read, Config.GetConfig(False, 0))
    End Sub

    <Fact>
    Public Sub GetConfig_BacksUpOnlyTheFirstFileItReads()
        ' The backup is deleted so that the first forced read writes it; the second forced read
        ' must leave it holding 1, not 2.
        IO.File.Delete(backupPath)
        Dim first = Host.NewConfig()
        first.DbBackupMaxCount = 1
        Config.SaveConfig(first)
        Config.GetConfig(True, 0)

        Dim second = Host.NewConfig()
        second.DbBackupMaxCount = 2
        Config.SaveConfig(second)
        Assert.Equal(2, Config.GetConfig(True, 0).DbBackupMaxCount)

        Dim e As Exception = Nothing
        Assert.Equal(1, Data.XMLtoGeneric(Of Structures.Config)(IO.File.ReadAllText(backupPath), "NinjaAutoprov", e).DbBackupMaxCount)
    End Sub

    <Fact>
    Public Sub GetConfig_RetriesAndLogsAMissingFileThenReturnsTheCachedConfig()
        Dim cached = Host.NewConfig()
        Config.SaveConfig(cached)
        ' With the file gone, a forced read has nothing to parse and must fall back to the cache.
        IO.File.Delete(configPath)
        Dim logPath = "C:\NinjaAutoprovAppData\Global.log"
        Dim linesBefore = If(IO.File.Exists(logPath), IO.File.ReadAllLines(logPath).Length, 0)

        Try
            Assert.Same(cached, Config.GetConfig(True, 0))
            Dim logged = IO.File.ReadAllLines(logPath).Skip(linesBefore).ToList()
            ' Ten new log lines means ten attempts, each logging the missing path before the
            ' cached config is returned.
            Assert.Equal(10, logged.Count)
            Assert.All(logged, Sub(l) Assert.Contains($"file ""{configPath}"" does not exist", l))
        Finally
            ' Rewrites the file so that later tests sharing the fixture find it again.
            Config.SaveConfig(cached)
        End Try
    End Sub

    <Fact>
    Public Sub ConvertDbConnections_TurnsTheConfiguredConnectionsIntoSql2Connections()
        Dim connections = Config.GenericConverters.ConvertDbConnections(True)

        ' Single, because NewConfig adds exactly one connection with ID main and index 0.
        Dim c = Assert.Single(connections)
        Assert.Equal("main", c.ID)
        Assert.Equal(SQL2.dbTypes.MySQL, c.Type)
        Assert.Equal(Host.ConnectionString, c.ConnectionString)
    End Sub
End Class
