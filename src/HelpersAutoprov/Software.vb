Namespace HelpersAutoprov
Public Class Software

    ''' <summary>
    ''' Removes the folders under <paramref name="softwareFolderPath"/>'s Temp\ that are over a day old.
    ''' </summary>
    Public Shared Sub RemoveOldTempFolder___XXX(softwareFolderPath As String)
        ' Path.Combine with "Temp\" keeps the trailing backslash.
        Dim temp As New IO.DirectoryInfo(IO.Path.Combine(softwareFolderPath, "Temp\"))
        ' A missing Temp folder means there is nothing to remove.
        If Not temp.Exists Then Return
        For Each d In temp.GetDirectories()
            ' Age is judged by LastWriteTime against a cutoff recomputed on each pass: checked at
            ' 10:00, a folder last written at 09:59 the day before is removed, and one written at
            ' 10:01 stays. DeleteDirectory deletes recursively and swallows failures, so a folder
            ' that is in use is simply left where it is.
            If d.LastWriteTime < Now.AddDays(-1) Then HelpersTerziusPublic.InOut.DeleteDirectory(d.FullName)
        Next
    End Sub

    ''' <summary>
    ''' CreateDirectory also makes any missing parent folders and succeeds if the folder exists; err
    ''' is written only on failure, so callers must start with it empty.
    ''' </summary>
    Public Shared Sub CreateTempFolder(ByRef err As String, path As String)
        Try
            IO.Directory.CreateDirectory(path)
        Catch ex As Exception
            err = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The APR file of a branded scheme: its params, one \Section\Name=value line each.
    ''' </summary>
    Public Shared Function GenerateAPR(fileBuilderFolder As String, templateVersion As Integer, saveToFile As Boolean, schemeGUID As String,
                                       aprParams As List(Of PhoneParams.AprParam), license As XLicense.Lic) As Byte()
        ' Lines are joined with CRLF and have no trailing break, with no escaping: params \A\B=1
        ' and \C\D=x become "\A\B=1", CRLF, "\C\D=x", encoded as UTF-8.
        Return Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, aprParams.Select(Function(p) $"{p.Key}={p.Value}")))
    End Function

    ''' <summary>
    ''' The APR file of a scheme: what the call is given, one \Section\Name=value line each, then
    ''' <paramref name="moreParams"/>.
    ''' </summary>
    Public Shared Function GenerateAPR(fileBuilderFolder As String, templateVersion As Integer, saveToFile As Boolean, schemeGUID As String, brandID As Integer,
                                       license As XLicense.Lic, fetchUrlSequence As AutoprovConsts.fetchUrlSequence, checkExeName As String, licenseValidation As Boolean,
                                       salt As String, skipSIPUserInfo As Boolean, suppressUserPWD As Boolean, isACSCompiler As Boolean, reserved1 As String, reserved2 As String,
                                       isFromRequestURL As Boolean, moreParams As String) As Byte()
        ' Booleans are written as 1 or 0 and the enum as its integer. moreParams goes in verbatim
        ' as the last line, so a multi-line text adds all its lines, and an empty one leaves a
        ' final CRLF.
        Dim lines As New List(Of String) From {
            $"\Scheme\GUID={schemeGUID}",
            $"\Scheme\BrandID={brandID}",
            $"\Scheme\FetchUrlSequence={CInt(fetchUrlSequence)}",
            $"\CompilerValue\CheckExeName={checkExeName}",
            $"\CompilerValue\LicenseValidation\Enabled={If(licenseValidation, 1, 0)}",
            $"\WebApp\ParamSalt={salt}",
            $"\CompilerValue\SkipSIPUserDatainFetchURL={If(skipSIPUserInfo, 1, 0)}",
            $"\CompilerValue\SkipSIPUserPWDinFetchURL={If(suppressUserPWD, 1, 0)}",
            $"\CompilerValue\ACS={If(isACSCompiler, 1, 0)}",
            $"\WebApp\IsFromRequestURL={If(isFromRequestURL, 1, 0)}",
            moreParams}
        Return Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
    End Function
End Class

Public Class Queries
    Public Class DB
        Public Class Files
            ''' <summary>
            ''' The files of the scheme <paramref name="schemeGUID"/> from ninja_files.
            ''' </summary>
            Public Shared Function GetFiles(schemeGUID As String, mustBeNotDeleted As Boolean) As List(Of AutoprovLibs.v2.Structures.DB.File)
                ' When mustBeNotDeleted is True, only rows with Deleted=0 are returned.
                Dim whereS = "SchemeGUID=@SchemeGUID" & If(mustBeNotDeleted, " AND Deleted=0", "")
                ' The GUID is sent as the parameter @SchemeGUID, never spliced into the SQL text.
                Dim values As New List(Of HelpersTerziusPublic.SQL2.FieldValue) From {New HelpersTerziusPublic.SQL2.FieldValue("SchemeGUID", schemeGUID)}
                ' GetTableName returns the enum member's name, which is the table name
                ' ninja_files.
                Dim dTable = HelpersTerziusPublic.SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files), whereS, "", values)
                ' Columns become File properties by name; any column without a matching property
                ' is ignored.
                Return HelpersTerziusPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.DB.File)(dTable)
            End Function
        End Class
    End Class
End Class
End Namespace
