' Builds branded self-extracting setup packages on the server. A template installer is copied into
' a per-call temp folder. It is packed into a Chilkat zip along with an APR buffer, the scheme's
' stored files, an optional setup.ini and an icon. The zip is written as a self-extracting exe
' that auto-runs the template with switches taken from a line-delimited parameter string. The exe
' is then version-patched and optionally signed by external tools, and templates at 8.5.0 or above
' can also be wrapped into an MSI through a generated XML config. BuildPhoneSfx drives the whole
' path, errors travel back through a ByRef string, and an empty string means success.
Imports Chilkat

Namespace AutoprovLibs.v2
Public Class Setup

#Region "Inner class"
  ''' <summary>
  ''' One entry of the parameter table. ParamLong is the lookup key in the parameter string, and
  ''' ParamShort is its last path segment, used as the switch or ini key. ForNonBrand keeps the
  ''' entry for non-brand builds, and ForIniFile sends it to setup.ini rather than the command line
  ''' for templates at 8.5.0 or above.
  ''' </summary>
  Private Class CompilerParam
    Public Property ParamLong As String
    Public Property ParamShort As String
    Public Property ForNonBrand As Boolean
    Public Property ForIniFile As Boolean
    Public Property Value As String
  End Class
#End Region

  ''' <summary>
  ''' BuildPhoneSfx treats any value above zero as "return a buffer" and NotSet as "write to the
  ''' scheme's folder"; only EXE and MSI are compared by equality.
  ''' </summary>
  Public Enum OutputSotwareType As Integer
    NotSet = 0
    EXE = 1
    MSI = 2
    ZIP = 8
  End Enum

  ''' <summary>
  ''' Built the new image of setup based on existing template and given options into the scheme <paramref name="schemeGUID"/>
  ''' </summary>
  ''' <param name="err">Error output info <see cref="System.String"/></param>
  ''' <returns><paramref name="err"/> = "" if success, other wise its contains the error.</returns>
  Public Shared Function BuildPhoneSfx(ByRef err As String,
                                       ByRef buffSoftware As Byte(),
                                       ByRef downloadFileName As String,
                                       ByRef msiCreated As Boolean,
                                       buffAPR As Byte(),
                                       softwareFolderPath As String,
                                       softwareTemplateFileInfo As Structures.SoftwareTemplateFileInfo,
                                       schemeGUID As String,
                                       licenseBrandName As String,
                                       isBrand As Boolean,
                                       brandFileName As String, archiveName As String,
                                       params As String,
                                       bufferOutputType As OutputSotwareType,
                                       doSignSoftware As Boolean) As Boolean

    ' Returns before any folder is created, so nothing needs cleaning up on this path.
    If buffAPR Is Nothing OrElse buffAPR.Length = 0 Then
      err = "APR buffer is empty!"
      Return False
    End If

    If softwareFolderPath = "" Then
      softwareFolderPath = "C:\MiveTia\Setups\"
    End If

    '' Clear temp folder (remove till it done)
    HelpersAutoprov.Software.RemoveOldTempFolder___XXX(softwareFolderPath)
    ' Each call gets its own random temp folder, which is removed at the end of the function on
    ' every path that reaches it.
    Dim tempFolderName As String = HelpersObnorelPublic.Common.NewGUID(16)
    Dim tempFolderPath As String = IO.Path.Combine(softwareFolderPath, "Temp\", tempFolderName)
    ' CreateTempFolder reports through err, and every later stage is gated on err still being
    ' empty.
    Call HelpersAutoprov.Software.CreateTempFolder(err, tempFolderPath)

    Dim aprFileName = String.Format("{0}.apr", brandFileName)
    Dim sfxFileName As String = String.Format("{0}.exe", brandFileName)
    Dim exeFileName = String.Format("{0}.exe", archiveName)
    Dim msiFileName = String.Format("{0}.msi", archiveName)
    ' Brand builds always unpack to %TMP%\melvarex\, while other builds unpack to a folder named
    ' after brandFileName.
    Dim unZipBrandFolder As String = String.Format("%TMP%\{0}\", IIf(isBrand, "melvarex", brandFileName))
    If (err = "") Then
      Dim samplePath As String = softwareTemplateFileInfo.FilePath

      If IO.File.Exists(samplePath) Then
        ' The template is copied under the brand exe name because that same name is later set as
        ' AutoRun, so the self-extractor launches this copy after unpacking.
        HelpersObnorelPublic.InOut.CopyFile(err, samplePath, IO.Path.Combine(tempFolderPath, sfxFileName))
      Else
        err = String.Format("Software template: ""{0}"" could not be found!", samplePath)
      End If

      If err = "" Then

        Dim zip As New Chilkat.Zip
        ' The Chilkat component must be unlocked before any Append or WriteExe call on it.
        zip.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")

        ' Signing this inner copy before it is zipped means the template that actually runs is
        ' signed, separately from the outer self-extractor signed later.
        If doSignSoftware Then
          SignSoftware(IO.Path.Combine(tempFolderPath, sfxFileName))
        End If

        '' Build software template
        '' Append template into the temp folder to extract from it temp files.
        zip.AppendOneFileOrDir(IO.Path.Combine(tempFolderPath, sfxFileName), False)
        ' The APR buffer sits at the archive root beside the template exe, under brandFileName
        ' with an .apr extension.
        zip.AppendData(aprFileName, buffAPR)

        ' Every key the builder reads is listed here, so Find on any of these keys returns an
        ' entry and never Nothing. AppIDBrand, BrandMutex and CheckLic are the only entries marked
        ' ForNonBrand = False.
        Dim compilerParams As New List(Of CompilerParam)
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = "\CompilerValue\AppIDBrand"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\Brand"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandSetup"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandDesktop"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\DelBrandDesktop"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandFileName"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = True, .ParamLong = "\CompilerValue\BrandMutex"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = False, .ForIniFile = False, .ParamLong = "\CompilerValue\CheckLic"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\CTIChecked"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\Dir"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\OTL"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowLicForm"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowCustomForm1"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = True, .ParamLong = "\CompilerValue\ShowBuildForm"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\StartSoft"})
        compilerParams.Add(New CompilerParam() With {.ForNonBrand = True, .ForIniFile = False, .ParamLong = "\CompilerValue\TAPI"})

        ' Must run before any Value or ParamShort is read, since both are filled only there.
        SetCompilerParamsValues(compilerParams, params)

        ' schemeGUID must be at least 32 characters or Substring throws. The first 32 are split
        ' into 8-4-4-4-12 groups, so "0123456789abcdef0123456789abcdef" becomes
        ' 01234567-89ab-cdef-0123-456789abcdef inside the braces.
        Dim AppId As String = String.Format("{{{{{0}-{1}-{2}-{3}-{4}}}", schemeGUID.Substring(0, 8), schemeGUID.Substring(8, 4), schemeGUID.Substring(12, 4), schemeGUID.Substring(16, 4), schemeGUID.Substring(20, 12))

        ' Non-brand builds that set BrandFileName get AppIDBrand and BrandMutex overwritten with
        ' values derived from the scheme, whatever the parameter string held.
        Dim compilerBrandFileName As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandFileName").Value
        If Not isBrand And compilerBrandFileName > "" Then
          Dim appIdParam As CompilerParam = compilerParams.Find(Function(x) Object.Equals(x.ParamLong, "\CompilerValue\AppIDBrand"))
          If appIdParam IsNot Nothing Then appIdParam.Value = AppId
          Dim mutexParam As CompilerParam = compilerParams.Find(Function(x) Object.Equals(x.ParamLong, "\CompilerValue\BrandMutex"))
          If mutexParam IsNot Nothing Then mutexParam.Value = schemeGUID
        End If

        ' Every brace is stripped, so the MSI's upgrade code and ApplicationId are built from the
        ' bare 8-4-4-4-12 text.
        Dim paramAppID As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\AppIDBrand").Value
        paramAppID = Replace(Replace(paramAppID, "{", ""), "}", "")

        ' 2016.5.31 : added for beta version
        If Not softwareTemplateFileInfo.SoftwareVersionInt < 8005000 Then

          ' Only templates at 8005000 or above, the 8.5.0 threshold named in the MSI error, read
          ' ini-flagged values from setup.ini. The text is a leading blank line, then "[Brand]",
          ' then an empty line, then one "Brand=value" style pair per line using ParamShort as the
          ' key.
          Dim sbSetupINI As New Text.StringBuilder
          sbSetupINI.AppendLine()
          sbSetupINI.Append("[Brand]")
          sbSetupINI.AppendLine()
          For Each iniParam In compilerParams.FindAll(Function(x) x.ForIniFile = True)
            sbSetupINI.AppendLine()
            sbSetupINI.AppendFormat("{0}={1}", iniParam.ParamShort, iniParam.Value)
          Next

          ' setup.ini and the brand files share the ..\melvarex\ prefix; keep them together when
          ' changing either.
          Dim setupIniPath As String = "..\melvarex\setup.ini"

          ' AppendString stores the ini as text in the archive, so nothing is written to disk
          ' here.
          zip.AppendString(setupIniPath, sbSetupINI.ToString())
        End If

        ' Every file stored for the scheme is unpacked under the same prefix as setup.ini.
        Dim files = HelpersAutoprov.Queries.DB.Files.GetFiles(schemeGUID, True)

        For Each file In files
          Dim fullBinPath = String.Format("..\melvarex\{0}", file.FileName)
          zip.AppendData(fullBinPath, file.FileBytes)
        Next

        Dim icoFilePath As String = ""

        ' The first file ending in ".ico", compared without regard to case, becomes the
        ' self-extractor icon.
        Dim icoFile As Structures.DB.File = files.Find(Function(x) x.FileName.EndsWith(".ico", True, Globalization.CultureInfo.InvariantCulture))
        If icoFile Is Nothing Then
          ' HttpContext.Current is only set during a web request, so the fallback icon can only be
          ' found when called from one.
          Dim physicalApplicationPath As String = System.Web.HttpContext.Current.Request.PhysicalApplicationPath
          Dim icoFileName As String = "VelmeMex.ico"


          icoFilePath = IO.Path.Combine(physicalApplicationPath, "App_Data\", icoFileName)
          ' A failed read is ignored here: with no bytes, the icon is simply not added to the
          ' archive, although ExeIconFile still points at the App_Data path.
          Dim icoBuff As Byte() = HelpersObnorelPublic.InOut.FileToByteArray("", icoFilePath)

          If icoBuff IsNot Nothing AndAlso icoBuff.Length > 0 Then
            Dim fullBinPath = String.Format("..\melvarex\{0}", icoFileName)
            zip.AppendData(fullBinPath, icoBuff)
          End If

        Else
          ' ExeIconFile needs a path on disk, so the stored icon bytes are written into the
          ' per-call temp folder, which lives until the end of the function.
          icoFilePath = IO.Path.Combine(tempFolderPath, icoFile.FileName)
          HelpersObnorelPublic.InOut.BytesToFile("", icoFile.FileBytes, icoFilePath)
        End If

        With zip
          ' With AutoTemp off, unpacking goes to ExeUnzipDir rather than a Chilkat-chosen temp
          ' folder.
          .AutoTemp = False

          ' These settings make the self-extractor unpack without any UI and wait for the auto-run
          ' setup to finish.
          .ExeSilentProgress = True
          .ExeNoInterface = True
          .ExeFinishNotifier = False
          .ExeWaitForSetup = True
          .TempDir = softwareFolderPath

          .AutoRun = sfxFileName
          .ExeUnzipDir = unZipBrandFolder
          .ExeIconFile = icoFilePath
          ' Code page 65001 is UTF-8, so non-ASCII entry names unpack correctly.
          .OemCodePage = 65001
        End With

        ' 2016.5.31 : added for beta version
        Dim belowVersion85 As Boolean = (softwareTemplateFileInfo.SoftwareVersionInt < 8005000)
        ' Non-brand builds include only ForNonBrand entries, while brand builds include all of
        ' them, and empty values are skipped. Ini-flagged values go on the command line only below
        ' 8.5.0. For example, ShowLicForm="1" yields ' /ShowLicForm="1"' for version 8004000 but
        ' lands in setup.ini for 8005000.
        Dim sbRunParams As New System.Text.StringBuilder
        For Each param In compilerParams.FindAll(Function(x) x.ForNonBrand = True OrElse (isBrand = True AndAlso x.ForNonBrand = False))
          If param.Value > "" Then
            If (Not param.ForIniFile) Or (param.ForIniFile And belowVersion85) Then
              sbRunParams.AppendFormat(" /{0}=""{1}""", param.ParamShort, param.Value)
            End If
          End If
        Next

        ' Deployment "1" adds /silent, "2" adds /verysilent, and any other value adds nothing.
        Dim deployment As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Deployment", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
        If deployment = "1" Then
          sbRunParams.Append(" /silent")
        ElseIf deployment = "2" Then
          sbRunParams.Append(" /verysilent")
        End If

        ' With both flags set, the tasks are joined with ", " into ' /mergetasks="!desktopicon,
        ' !quicklaunchicon, !createwinstartgroup"'.
        Dim arTasks As New ArrayList
        Dim noDesktopIco As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoDesktopICOs", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
        If noDesktopIco = "1" Then
          arTasks.Add("!desktopicon")
          arTasks.Add("!quicklaunchicon")
        End If

        Dim noWinStartGroup As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\NoWinStartGroup", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
        If noWinStartGroup = "1" Then
          arTasks.Add("!createwinstartgroup")
        End If

        If arTasks.Count > 0 Then
          sbRunParams.AppendFormat(" /mergetasks=""{0}""", HelpersObnorelPublic.Common.ArrayToString(arTasks, ", "))
        End If

        ' The filter above drops ForNonBrand = False entries for non-brand builds, so the derived
        ' app id and mutex are added here explicitly as /AppIDBrand and /BrandMutex.
        If Not isBrand And compilerBrandFileName > "" Then
          Dim appIdKey As String = "\CompilerValue\AppIDBrand"
          Dim mutexKey As String = "\CompilerValue\BrandMutex"
          ' Both keys reduce to their last segment, giving AppIDBrand and BrandMutex to match the
          ' ParamShort naming.
          If appIdKey > "" AndAlso appIdKey.IndexOf("\") > -1 Then appIdKey = appIdKey.Substring(appIdKey.LastIndexOf("\") + 1)
          If mutexKey > "" AndAlso mutexKey.IndexOf("\") > -1 Then mutexKey = mutexKey.Substring(mutexKey.LastIndexOf("\") + 1)
          sbRunParams.AppendFormat(" /{0}=""{1}""", appIdKey, AppId)
          sbRunParams.AppendFormat(" /{0}=""{1}""", mutexKey, schemeGUID)
        End If

        ' AutoRunParams is left at its default when there are no switches to pass.
        If sbRunParams.Length > 0 Then
          zip.AutoRunParams = sbRunParams.ToString()
        End If

        ' 2016.5.31 : added for beta version
        Dim brandProductDesktopIcon As String = compilerParams.Find(Function(x) x.ParamLong = "\CompilerValue\BrandDesktop").Value

        ' The BrandDesktop value names the product in both the MSI and the version resource. For
        ' example, "MyPhone" with ProductVersion "8.5.0" gives "MyPhone 8.5.0".
        Dim msiProductName As String = String.Format("{0} {1}", brandProductDesktopIcon, softwareTemplateFileInfo.ProductVersion)


        If bufferOutputType > 0 Then ' output type (1)EXE/(2)MSI

          ' This starts as the exe name and is replaced with the MSI name only when an MSI is
          ' produced.
          downloadFileName = exeFileName

          ' A new random folder per call keeps concurrent builds of the same archive name apart.
          ' It is removed when the Try block ends, whether or not it failed.
          Dim pathSfxTempFolder As String = IO.Path.Combine(softwareFolderPath, "Temp\", HelpersObnorelPublic.Common.NewGUID(16))
          ' The download file is named after archiveName, not brandFileName, since brandFileName
          ' names the inner template.
          Dim pathSfxDownload As String = IO.Path.Combine(pathSfxTempFolder, downloadFileName)

          Dim diSfxDownload As New IO.DirectoryInfo(pathSfxTempFolder)
          Try

            diSfxDownload.Create()
            ' The zip is disposed straight after writing so the exe is closed before the external
            ' patcher opens it.
            zip.WriteExe(pathSfxDownload)
            zip.Dispose()

            ' Patching rewrites the exe's version resource, so it runs before signing; a signature
            ' applied first would not cover the patched file.
            Call PatchSoftwareInfo(pathSfxDownload, softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, brandProductDesktopIcon, brandProductDesktopIcon, brandProductDesktopIcon)
            If doSignSoftware Then
              SignSoftware(pathSfxDownload)
            End If

            If bufferOutputType = OutputSotwareType.EXE Then

              ' The bytes must be read before Finally deletes the folder holding the exe.
              buffSoftware = HelpersObnorelPublic.InOut.FileToByteArray(err, pathSfxDownload)

            ElseIf bufferOutputType = OutputSotwareType.MSI Then

              ' MSI output is refused for templates below 8.5.0, and buffSoftware is then left
              ' unchanged.
              If softwareTemplateFileInfo.SoftwareVersionInt < 8005000 Then
                err = "Cannot create MSI pack for versions below 8.5.0...!"
              Else
                Dim _msiPath As String = ""
                ' BuildMSI writes the .msi beside the exe in this temp folder and returns its path
                ' through _msiPath, so it is read before cleanup too.
                msiCreated = BuildMSI(err, _msiPath, pathSfxDownload, paramAppID, msiProductName, params, doSignSoftware)

                downloadFileName = msiFileName
                buffSoftware = HelpersObnorelPublic.InOut.FileToByteArray(err, _msiPath)
              End If

            End If

          Catch ex As Exception
            ' Any failure while writing, patching, signing or reading surfaces as the exception
            ' message in err.
            err = ex.Message
          Finally
            ' Runs on success and failure alike, so no per-call download folder remains.
            HelpersObnorelPublic.InOut.DeleteDirectory(pathSfxTempFolder)
          End Try

        Else

          ' Plain concatenation, so softwareFolderPath must end with a backslash, as the default
          ' does. The result is one persistent folder per scheme.
          Dim diSetup As New IO.DirectoryInfo(String.Format("{0}{1}", softwareFolderPath, schemeGUID))
          If Not diSetup.Exists Then
            Try
              diSetup.Create()
            Catch
              err = "Cannot create sub folder in application folder!"
            End Try

          End If

          If err = "" Then

            ' Earlier MSIs for the scheme are deleted first, so the folder holds at most the one
            ' built by this call.
            Dim selFileMasks As String = "*.msi"
            Dim oldFiles As String() = IO.Directory.GetFiles(diSetup.FullName,
                                                             selFileMasks,
                                                             IO.SearchOption.TopDirectoryOnly)
            ' Updated 2016.4.19
            For Each fi In oldFiles
              HelpersObnorelPublic.InOut.DeleteFile(fi)
            Next

            'updated 2016.4.19
            exeFileName = String.Format("{0}___{1}___{2}.exe", softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, archiveName)

            Dim exeFilePath As String = String.Format("{0}\{1}", diSetup.FullName, exeFileName)

            ' An exe with the same name is kept by renaming it with its last write time as 14
            ' digits, for example "8.5.0___12___Setup_<yyyyMMddHHmmss>.exe".
            Dim existsFi = New IO.FileInfo(exeFilePath)
            If existsFi.Exists Then
              Dim lastModified = existsFi.LastWriteTime
              Dim newFilePath As String = exeFilePath.Substring(0, exeFilePath.LastIndexOf("."))
              newFilePath = String.Format("{0}_{1}{2}", newFilePath, Format(lastModified, "yyyyMMddHHmmss"), existsFi.Extension)
              existsFi.MoveTo(newFilePath)

            End If

            ' WriteExe reports failure through its return value, which is turned into err.
            If Not zip.WriteExe(exeFilePath) Then err = "Cannot write the setup exe!"
            zip.Dispose()

            ' Patching and signing run even when WriteExe failed, but the later MSI step checks
            ' err.
            Call PatchSoftwareInfo(exeFilePath, softwareTemplateFileInfo.ProductVersion, softwareTemplateFileInfo.BuildNumber, brandProductDesktopIcon, brandProductDesktopIcon, brandProductDesktopIcon)

            If doSignSoftware Then
              SignSoftware(exeFilePath)
            End If

            ' No MSI is built without the exe; BuildMSI would clear err once its wrapper starts.
            If err = "" AndAlso Not softwareTemplateFileInfo.SoftwareVersionInt < 8005000 Then
              Dim _msiPath As String = ""
              msiCreated = BuildMSI(err, _msiPath, exeFilePath, paramAppID, msiProductName, params, doSignSoftware)
            End If

          End If

        End If
      End If

    End If

    ' Removes the per-call template folder, including any icon written into it.
    HelpersObnorelPublic.InOut.DeleteDirectory(tempFolderPath)

    ' Success means only that err is still empty; msiCreated and buffSoftware carry the other
    ' results.
    Return (err = "")
  End Function


  ''' <summary>
  ''' The IIf gives Detect="executable" for an empty value and Detect="" otherwise, and Value always
  ''' holds the given text. BuildMSI uses this so empty fields such as icon and version have the
  ''' wrapper take them from the wrapped executable.
  ''' </summary>
  Private Shared Function SetNodeAttributes(value As String) As List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
    Dim ret As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
    With ret
      .Add(IIf(value = "",
               New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Detect", "executable"),
               New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Detect", "")))
      .Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", value))
    End With

    Return ret
  End Function


  ''' <summary>
  ''' Writes an XML config beside the exe, runs the external wrapper on it and reports the MSI path
  ''' through msiFilePath. The Boolean result and the cleared message mean the wrapper process
  ''' started, not that it succeeded.
  ''' </summary>
  Private Shared Function BuildMSI(ByRef cmdMessage As String,
                            ByRef msiFilePath As String,
                            sfxFilePath As String,
                            appId As String,
                            productName As String,
                            params As String,
                            doSignSoftware As Boolean) As Boolean

    ' Each optional MSI property comes from the same line-delimited parameter string as the
    ' compiler values; missing ones end up empty and marked for detection.
    Dim manufacturer As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Manufacturer", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Dim comments As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Comments", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Dim contact As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\Contact", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Dim helpLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\HelpLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Dim updateLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\UpdateLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Dim aboutLink As String = HelpersAutoprov.Params.GetParamValue(params, "\CompilerValue\AboutLink", HelpersAutoprov.Params.paramsListDelimiter.LineBreak)

    Dim sfxFileName As String = sfxFilePath
    ' The exe path must contain a dot. For example, "X\Setup.exe" gives the MSI "X\Setup.msi" and
    ' the config "X\Setup.xml", and the original full exe path is kept in sfxFileName.
    sfxFilePath = sfxFilePath.Substring(0, sfxFilePath.LastIndexOf("."))
    msiFilePath = sfxFilePath & ".msi"
    Dim xmlFilePath As String = sfxFilePath & ".xml"

    Const KEY_NAME As String = "MsiWrapper"
    ' The "_is1" suffix is appended to the app id to form the wrapped installer's ApplicationId.
    Dim appIdApp As String = String.Format("{0}_is1", appId)
    ' The upgrade code is an MD5 of the app id, so the same scheme always yields the same code
    ' across builds. Dashes at 8, 13, 18 and 23 turn the 32 hex digits into 8-4-4-4-12 form, which
    ' is then wrapped in braces.
    Dim upgradeCode As String = HelpersObnorelPublic.Crypt.MD5.MD5Hash(appId, HelpersObnorelPublic.Crypt.MD5.MD5Format.UpperHEXstring)
    If upgradeCode > "" AndAlso upgradeCode.Length > 23 Then
      upgradeCode = upgradeCode.Insert(8, "-")
      upgradeCode = upgradeCode.Insert(13, "-")
      upgradeCode = upgradeCode.Insert(18, "-")
      upgradeCode = upgradeCode.Insert(23, "-")
    End If
    upgradeCode = String.Format("{{{0}}}", upgradeCode)

    Dim xd = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc(KEY_NAME)

    Dim iconAttrib = SetNodeAttributes("")
    Dim versionAttrib = SetNodeAttributes("")
    Dim productAttrib = SetNodeAttributes(productName)
    Dim manufacturerAttrib = SetNodeAttributes(manufacturer)
    Dim commentsAttrib = SetNodeAttributes(comments)
    Dim contactAttrib = SetNodeAttributes(contact)
    Dim helpLinkAttrib = SetNodeAttributes(helpLink)
    Dim updateLinkAttrib = SetNodeAttributes(updateLink)
    Dim aboutLinkAttrib = SetNodeAttributes(aboutLink)

    ' ChildNodes(1) is used as the parent, so the document from XmlInitXmlDoc must have at least
    ' two top-level nodes.
    Dim _mainNode As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, xd.ChildNodes(1), "Installer", "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "IconFile", iconAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "Output", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("FileName", msiFilePath), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "InstallPrivileges", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "Elevated"), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "PerUser", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "auto"), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "ElevateExecutable", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "administrators"), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "UpgradeCode", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", upgradeCode), "")
    ' An empty ProductId is written as is.
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "ProductId", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "ProductVersion", versionAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "ProductName", productAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "Manufacturer", manufacturerAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "Comments", commentsAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "Contact", contactAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "HelpLink", helpLinkAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "UpdateLink", updateLinkAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _mainNode, "AboutLink", aboutLinkAttrib, "")

    ' WrappedInstaller is a sibling of Installer under the same parent.
    Dim _wrappedInstaller As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, xd.ChildNodes(1), "WrappedInstaller", "")

    Dim executableAttrib As New List(Of HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute)
    ' The full exe path goes into FileName.
    executableAttrib.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("FileName", sfxFileName))
    executableAttrib.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("SuccessCodes", ""))
    executableAttrib.Add(New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Impersonate", "yes"))

    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _wrappedInstaller, "Executable", executableAttrib, "")

    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _wrappedInstaller, "ApplicationId", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", appIdApp), "")

    Dim _install As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _wrappedInstaller, "Install", "")

    ' Install arguments are left empty for every UI level, so the exe runs with the switches
    ' already baked into it.
    Dim _inst_arguments As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _install, "Arguments", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    ' Silent Type  Usefull Parameters
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _inst_arguments, "UILevelNone", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _inst_arguments, "UILevelBasic", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _inst_arguments, "UILevelReduced", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _inst_arguments, "UILevelFull", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")

    Dim _unInstall As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _wrappedInstaller, "Uninstall", "")
    Dim _uninst_arguments As Xml.XmlNode = HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _unInstall, "Arguments", New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", ""), "")
    ' Every uninstall UI level passes the same very-silent argument.
    Dim verySilentAttrib As New HelpersObnorelPublic.XML.XmlBuilder.XmlNodeAttribute("Value", "-ap ""/verysilent""")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _uninst_arguments, "UILevelNone", verySilentAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _uninst_arguments, "UILevelBasic", verySilentAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _uninst_arguments, "UILevelReduced", verySilentAttrib, "")
    HelpersObnorelPublic.XML.XmlBuilder.XmlAppendNode(xd, _uninst_arguments, "UILevelFull", verySilentAttrib, "")

    ' The config must be on disk before the wrapper is launched with its path.
    xd.Save(xmlFilePath)

    Dim wrapperAppPath As String = IO.Path.Combine("C:\MiveTia\", "MsiWrapperBatch.exe")
    Dim wrapperAppParam As String = String.Format("config=""{0}""", xmlFilePath)
    ' Only whether the process started is checked. Output or an exception message is left in
    ' cmdMessage when the start fails.
    Dim returned As Boolean = ExecuteCMD(wrapperAppPath, wrapperAppParam, cmdMessage)
    If returned Then
      cmdMessage = ""

      If doSignSoftware Then
        ' The MSI is signed only when the wrapper started.
        SignSoftware(msiFilePath)
      End If
    End If

    Return returned
  End Function

  ''' <summary>
  ''' For each entry, ParamShort becomes the text after the last backslash, so
  ''' "\CompilerValue\Brand" gives "Brand", and Value is looked up in the line-delimited params by
  ''' the full key.
  ''' </summary>
  Private Shared Sub SetCompilerParamsValues(ByRef compilerParams As List(Of CompilerParam), params As String)
    For Each cp In compilerParams
      If cp.ParamLong > "" AndAlso cp.ParamLong.IndexOf("\") > -1 Then cp.ParamShort = cp.ParamLong.Substring(cp.ParamLong.LastIndexOf("\") + 1)
      cp.Value = HelpersAutoprov.Params.GetParamValue(params, cp.ParamLong, HelpersAutoprov.Params.paramsListDelimiter.LineBreak)
    Next

  End Sub

  ''' <summary>
  ''' Patches software information
  ''' </summary>
  ''' <param name="filePath">Full path of the software to be patched</param>
  ''' <param name="versionNumber"></param>
  ''' <param name="buildNumber"></param>
  ''' <param name="product">Name of the product</param>
  ''' <param name="description"></param>
  ''' <param name="title"></param>
  ''' <remarks>
  ''' Software should exists on the temp folder and it should run on the server.
  ''' The patching information is to update the version number, company name, .. in the exe file itself.
  ''' </remarks>
  Public Shared Sub PatchSoftwareInfo(filePath As String, versionNumber As String, buildNumber As String, product As String, description As String, title As String)
    Dim langID As String = "1033"
    Dim copyright As String = String.Format("Copyright © {0} Contoso Systems", Today.Year)
    Dim company As String = "Contoso Systems"
    Dim versionInformation As String = String.Format("{0}.{1}", versionNumber, buildNumber)
    Dim productVersionInformation As String = String.Format("{0}.{1}", versionNumber, buildNumber)
    Dim productName As String = String.Format("{0} {1}", product, versionNumber)

    Dim exePath As String = IO.Path.Combine("C:\MiveTia\", "verpatch.exe")
    Dim _CMD As String = """{0}"" {1} /pv {2} /langid {3} /s copyright ""{4}"" /s product ""{5}"" /s desc ""{6}"" /s company ""{7}"" /s title ""{8}"""
    ' Double quotes are removed from product, description and title so they cannot end the quoted
    ' arguments early.
    Dim params As String = String.Format(_CMD, filePath, versionInformation, productVersionInformation, langID, copyright, Replace(productName, """", ""), Replace(description, """", ""), company, Replace(title, """", ""))

    Try
      Dim pProcess As System.Diagnostics.Process
      pProcess = New System.Diagnostics.Process()
      Dim processStartInfo As New System.Diagnostics.ProcessStartInfo()
      processStartInfo.FileName = exePath
      processStartInfo.Arguments = params
      processStartInfo.UseShellExecute = False
      processStartInfo.RedirectStandardInput = True
      processStartInfo.RedirectStandardOutput = True
      processStartInfo.RedirectStandardError = True
      pProcess.StartInfo = processStartInfo
      pProcess.Start()

      ' Blocks until the patcher exits, so the caller's next step, signing or reading, sees the
      ' patched file.
      pProcess.WaitForExit()

      pProcess.Dispose()
      pProcess.Close()


    Catch ex As Exception
      ' Failures are only logged when configuration enables it and are never passed back to the
      ' caller.
      If Config.GetConfig(False, 0).LogSoftwarePatchInfo Then
        HelpersAutoprov.Log.SoftwarePatchVersion(ex.Message)
      End If
    End Try

  End Sub

  Public Shared Sub SignSoftware(pathFileToSign As String)
    ' signtool sign /f codesigning.pfx /p password /t http://tsa.startssl.com/rfc3161 filename.exe

    Dim certificatePath As String = IO.Path.Combine("C:\MiveTia\", "codesigning.pfx")
    Dim certificatePathsigtool As String = ""
    Dim keepCertificate As Boolean = False
    ' A certificate file already present is used and kept. Otherwise the embedded certificate is
    ' written to a randomly named file that is deleted after signing.
    If (New IO.FileInfo(certificatePath).Exists) Then
      certificatePathsigtool = certificatePath
      keepCertificate = True
    Else
      Dim certBuff As Byte() = Resources.GetFile("signtool_certificate", True, PelvoLix.BufferCryptType.bctBlowFish)
      Dim certPath As String = IO.Path.Combine("C:\MiveTia\", HelpersObnorelPublic.Common.NewGUID(16))
      Dim err As String = ""
      HelpersObnorelPublic.InOut.BytesToFile(err, certBuff, certPath)

      certificatePathsigtool = certPath
    End If

    Dim param_sign_f As String = String.Format("/f ""{0}""", certificatePathsigtool)
    Dim param_sign_p As String = String.Format("/p {0}", "YOUR_CERTIFICATE_PASSWORD")
    Dim param_sign_t As String = String.Format("/tr {0}", "http://tsa.startssl.com/rfc3161")

    Dim param_sign_file As String = String.Format("""{0}""", pathFileToSign)

    Dim pathSigntoolCmd As String = IO.Path.Combine("C:\MiveTia\", "signtool.exe")
    ' Builds "sign /v" with the certificate, password, RFC 3161 timestamp server and quoted
    ' target. The outcome is only logged, never returned.
    Dim paramSigntoolCmd As String = String.Format("sign /v {0} {1} {2} {3}", param_sign_f, param_sign_p, param_sign_t, param_sign_file)
    Dim signResult As String = ""
    ExecuteCMD(pathSigntoolCmd, paramSigntoolCmd, signResult)
    If keepCertificate = False Then
      HelpersObnorelPublic.InOut.DeleteFile(certificatePathsigtool)
    End If

    If Config.GetConfig(False, 0).LogSoftwareSign Then
      HelpersAutoprov.Log.SoftwareSign(signResult)
    End If

  End Sub

  ''' <summary>
  ''' Runs an executable with redirected streams and waits for it to exit. The result only reflects
  ''' whether Start succeeded, and the exit code is never checked. outMessage holds "Process
  ''' started: true, process response: &lt;stdout&gt;" or an exception message.
  ''' </summary>
  Public Shared Function ExecuteCMD(processPath As String, processArgs As String, ByRef outMessage As String) As Boolean
    Dim returned As Boolean = False
    Try
      Dim pProcess As System.Diagnostics.Process
      pProcess = New System.Diagnostics.Process()
      Dim processStartInfo As New System.Diagnostics.ProcessStartInfo()
      processStartInfo.FileName = processPath
      processStartInfo.Arguments = processArgs
      processStartInfo.UseShellExecute = False
      processStartInfo.RedirectStandardInput = True
      processStartInfo.RedirectStandardOutput = True
      processStartInfo.RedirectStandardError = True
      pProcess.StartInfo = processStartInfo
      returned = pProcess.Start

      ' Standard output is read to the end before WaitForExit, so a child that fills the pipe
      ' cannot block while this side waits.
      Dim outputReader As IO.StreamReader = pProcess.StandardOutput
      Dim processOutput As String = outputReader.ReadToEnd
      outputReader.Dispose()

      outputReader.Close()
      pProcess.WaitForExit()

      pProcess.Dispose()
      pProcess.Close()

      outMessage = String.Format("Process started: {0}, process response: {1}", returned.ToString.ToLower, processOutput)
    Catch ex As Exception
      outMessage = ex.Message
    End Try
    Return returned
  End Function

End Class
End Namespace
