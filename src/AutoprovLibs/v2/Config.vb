' Keeps the application's configuration in one XML file on disk and mirrors it in the web
' application's shared state under the key Application_Configuration. GetConfig serves the cached
' object unless it is missing or a file read is forced, retries when the file is absent, and
' writes whatever it ends with back into the cache. SaveConfig writes the file first and updates
' the same cache entry only after that write succeeds. Both need a current HTTP request context,
' and the nested converter reads through GetConfig to build database connection objects.
Imports System.Web

Namespace AutoprovLibs.v2
Public Class Config

    ''' <summary>
    ''' Returns the path to the NinjaAutoprov configuration file
    ''' </summary>
    Public Shared Function GetConfigFilePath() As String
        Return "C:\NinjaAutoprovAppData\config.ini"

    End Function

    ''' <summary>
    ''' Saves the given Configuration object
    ''' </summary>
    Public Shared Function SaveConfig(configObj As Structures.Config) As Boolean
        ' Any exception from serializing, writing or reaching the application state is swallowed
        ' and reported only as False; if the write succeeds but the context lookup fails, the file
        ' has already changed while the cache keeps the old object.
        Try
            Dim xml = HelpersTerziusPublic.Data.GenericToXML(configObj, "NinjaAutoprov")
            xml.Save(GetConfigFilePath)

            Dim context As HttpContext = HttpContext.Current
            Dim CurrentApp As HttpApplicationState = context.Application
            CurrentApp.Item("Application_Configuration") = configObj

            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Shared Function GetConfig(forceReadFromFile As Boolean, Optional itterationCounter As Integer = 0) As Structures.Config
        Dim context As HttpContext = HttpContext.Current
        Dim CurrentApp As HttpApplicationState = context.Application
        Dim config As Structures.Config = CurrentApp.Item("Application_Configuration")
        Dim configFilePath = GetConfigFilePath()
        Dim createDefaultConfig = False
        Dim backupConfig As Boolean = True

        If config Is Nothing Or forceReadFromFile Then
            If Not New IO.FileInfo(configFilePath).Exists Then
                ' Each retry waits 200 ms and recurses with the counter raised by one, so a file
                ' that never appears is checked 11 times (counter 0 through 10). At the last level
                ' config keeps whatever the cache held, possibly Nothing, and no backup is
                ' attempted.
                If itterationCounter < 10 Then
                    Dim ex As New Exception($"Itteration counter: {itterationCounter}")
                    Dim exf As New Exception($"file ""{configFilePath}"" does not exist", ex)
                    HelpersAutoprov.Log.Global(exf, "GetConfig() > Not New IO.FileInfo(configFilePath).Exists")
                    Threading.Thread.Sleep(200)
                    config = GetConfig(forceReadFromFile, itterationCounter + 1)
                End If

                backupConfig = False
            Else
                Dim e As Exception = Nothing
                Dim xmlString = HelpersTerziusPublic.InOut.ReadTextData(configFilePath, e)

                ' On a read failure config keeps the cached value; on a parse failure it becomes
                ' Nothing. Either way it is written to the cache below, so a Nothing entry makes
                ' the next unforced call read the file again.
                If e IsNot Nothing Then
                    HelpersAutoprov.Log.Global(e, "GetConfig() > HelpersTerziusPublic.InOut.ReadTextData()")
                Else
                    config = HelpersTerziusPublic.Data.XMLtoGeneric(Of Structures.Config)(xmlString, "NinjaAutoprov", e)

                    If config Is Nothing Then
                        HelpersAutoprov.Log.Global(e, "GetConfig() > HelpersTerziusPublic.Data.XMLtoGeneric()")
                    End If
                End If
            End If
        End If

        If backupConfig Then
            ' The backup name replaces everything from the last dot, e.g.
            ' C:\NinjaAutoprovAppData\config.ini becomes C:\NinjaAutoprovAppData\config.bkp.ini.
            ' The copy is made only when no backup exists yet, so it keeps the first file seen,
            ' and this check also runs when config came from the cache.
            Dim backupFilePath = $"{configFilePath.Substring(0, configFilePath.LastIndexOf("."))}.bkp.ini"

            If Not New IO.FileInfo(backupFilePath).Exists Then
                IO.File.Copy(configFilePath, backupFilePath, True)
            End If
        End If

        If createDefaultConfig Then
            config = CreateNewDefaultConfig()
        End If

        CurrentApp.Item("Application_Configuration") = config

        Return config
    End Function

    ''' <summary>
    ''' Builds a configuration with no database connections and a single disabled server sync entry,
    ''' saves it through SaveConfig (ignoring its result) and returns it whether or not the save
    ''' worked.
    ''' </summary>
    Private Shared Function CreateNewDefaultConfig() As Structures.Config
        Dim serverSyncs As New List(Of Structures.Config.ServerSync)

        With serverSyncs
            Dim newServerSync As New Structures.Config.ServerSync
            newServerSync.Enabled = False
            newServerSync.Type = 151
            newServerSync.TimeStamp = Consts.Config.Sync.PhoneLicenses.TimeStamp
            newServerSync.Description = Consts.Config.Sync.PhoneLicenses.Description
            newServerSync.IsBgTask = False
            newServerSync.BgTaskTimerInMinutes = 2
            newServerSync.SaveXmlResults = False
            newServerSync.XmlResultsFolder = Consts.Config.Sync.PhoneLicenses.XmlResultsFolder
            .Add(newServerSync)
        End With

        Dim newConfig As New Structures.Config
        newConfig.AppInit = False
        newConfig.AppCheckDB = True
        newConfig.dbConnections = New List(Of Structures.Config.dbConnection)
        newConfig.AutoBackup = False
        newConfig.AutoBackupTimer = 0
        newConfig.PollCounterTimer = 120
        newConfig.DbBackupEnabled = True
        newConfig.DbBackupTimer = 1440
        newConfig.DbBackupMaxCount = 10
        newConfig.LogLicenseValidation = False
        newConfig.LogSoftwareSign = False
        newConfig.LogSoftwarePatchInfo = False

        newConfig.ServerSyncs = serverSyncs

        SaveConfig(newConfig)

        Return newConfig
    End Function

    Public Class GenericConverters
        ''' <summary>
        ''' Returns a database connection array
        ''' </summary>
        Public Shared Function ConvertDbConnections(forceReadFromFile As Boolean) As List(Of HelpersTerziusPublic.SQL2.DB_Connection)
            ' Returns an empty list when no configuration could be loaded; otherwise each stored
            ' connection maps to one DB_Connection in the same order, with its numeric Type cast
            ' to the dbTypes enum.
            Dim config As Structures.Config = v2.Config.GetConfig(forceReadFromFile, 0)
            Dim l As New List(Of HelpersTerziusPublic.SQL2.DB_Connection)

            If config IsNot Nothing Then
                For Each c In config.dbConnections

                    l.Add(New HelpersTerziusPublic.SQL2.DB_Connection(c.Index, c.ID, CType(c.Type, HelpersTerziusPublic.SQL2.dbTypes), c.ConnectionString))
                Next
            End If

            Return l
        End Function
    End Class

End Class
End Namespace
