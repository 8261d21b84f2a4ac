Namespace HelpersAutoprov
''' <summary>
''' Dated lines appended to a log file under C:\NinjaAutoprovAppData\, one file per kind.
''' </summary>
Public Class Log
    Public Shared Sub [Global](ex As Exception, where As String)
        Write("Global.log", $"{where}: {ex?.Message} {ex?.InnerException?.Message}")
    End Sub

    Public Shared Sub SoftwarePatchVersion(text As String)
        Write("SoftwarePatchVersion.log", text)
    End Sub

    Public Shared Sub SoftwareSign(text As String)
        Write("SoftwareSign.log", text)
    End Sub

    Private Shared Sub Write(fileName As String, text As String)
        Try
            IO.File.AppendAllText($"C:\NinjaAutoprovAppData\{fileName}", $"{Now:yyyy-MM-dd HH:mm:ss} {text}{vbCrLf}")
        Catch
            ' A log that cannot be written does not stop the caller.
        End Try
    End Sub
End Class

Public Class DB
    Public Shared Function GetTableName(table As AutoprovConsts.dbTables) As String
        Return table.ToString()
    End Function
End Class
End Namespace
