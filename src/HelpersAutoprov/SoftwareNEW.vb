' Works out the names and flags used to build a provisioning package from line-break-delimited
' parameter text, builds the package bytes, and turns file versions into comparable integers to
' pick a setup template. GenerateAPR first calls SetValues to fill the brand file name, archive
' name, executable name and license-validation flag through ByRef arguments, then hands them to
' Software.GenerateAPR. The version helpers encode major, minor and build as major*1000000 +
' minor*1000 + build. GetVersionInfo uses that number to choose among template executables.
Namespace HelpersAutoprov
Public Class SoftwareNEW

    ''' <summary>
    ''' Fills the four ByRef outputs from paramsText; callers must pass initialised variables,
    ''' because checkExeName is written only in the non-brand branch and otherwise keeps whatever
    ''' the caller passed in.
    ''' </summary>
    Public Shared Sub SetValues(ByVal license As XLicense.Lic, ByVal isBrand As Boolean, ByVal brandID As Integer, ByVal paramsText As String, _
                                ByRef brandFileName As String, ByRef archiveName As String, ByRef checkExeName As String, ByRef licenseValidation As Boolean)

        If isBrand Then
            brandFileName = Params.GetParamValue(paramsText, "\Brand\CheckExeName", Params.paramsListDelimiter.LineBreak)
            ' Comparing with "" is False for both an empty string and Nothing, so only a real
            ' value reaches the extension check.
            If brandFileName > "" Then
                If brandFileName.IndexOf(".") > -1 Then
                    ' ext keeps the dot, e.g. "MyApp.exe" has length 9 and its last dot at 5, so
                    ' Right takes 4 characters and gives ".exe".
                    Dim ext As String = Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))
                    ' Only a dot followed by three characters counts as an extension, so
                    ' "MyApp.exe" becomes "MyApp" while "setup.x" stays as it is.
                    If ext > "" AndAlso ext.Length = 4 Then
                        'Rimozione estensione
                        brandFileName = Left(brandFileName, brandFileName.LastIndexOf("."))
                    End If
                End If
            End If

            ' Only the exact text "1" enables validation; a missing or any other value gives
            ' False.
            licenseValidation = "1" = Params.GetParamValue(paramsText, "\CompilerValue\LicenseValidation\Enabled", Params.paramsListDelimiter.LineBreak)
        Else
            brandFileName = Params.GetParamValue(paramsText, "\CompilerValue\BrandFileName", Params.paramsListDelimiter.LineBreak)
            ' For example, BrandFileName "Foo" gives checkExeName "Foo.exe"; when the value is
            ' empty, checkExeName is left as passed in.
            If brandFileName > "" Then checkExeName = String.Format("{0}.exe", brandFileName)
            licenseValidation = False
        End If

        archiveName = Params.GetParamValue(paramsText, "\CompilerValue\ArchiveName", Params.paramsListDelimiter.LineBreak)

        'Nome finale del brand: questo è il vero nome, non importa quello che indica rispetto alla presenza o meno dell'estensione
        Dim definitiveBrandName As String = ""
        ' Brands(0) is read without a count check, while the second brand is used only when it
        ' exists, is enabled and matches brandID; with no match, definitiveBrandName stays empty.
        If brandID = license.Brands(0).BrandID Then
            definitiveBrandName = license.Brands(0).BrandName
        ElseIf license.Brands.Count > 1 Then
            If license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID Then
                definitiveBrandName = license.Brands(1).BrandName
            End If
        End If

        ' The license brand name is a fallback used only when the parameter left the name empty,
        ' so an explicit parameter always wins.
        If brandFileName = "" Then
            'Caso in cui il \CompilerValue\BrandFileName non è presente nei parametri w (è considerato obsoleto)
            brandFileName = definitiveBrandName
        End If
        If archiveName = "" Then
            'Caso in cui il \CompilerValue\ArchiveName non è presente nei parametri w (è considerato obsoleto)
            archiveName = definitiveBrandName
        End If

    End Sub

#Region "Generate APR"

    Public Shared Function GenerateAPR(ByVal license As XLicense.Lic, ByVal templateVersion As Integer, scheme As AutoprovLibs.v2.Structures.DB.Scheme,
                                       ByVal paramsE As String, ByVal paramsG As String, ByVal moreParams As String, ByVal isFromRequestURL As Boolean) As Byte()

        ' ACS compilation needs both the scheme flag and the licensed module; And evaluates both
        ' sides.
        Dim isACSCompiler As Boolean = scheme.ACSActive And XLicense.ModuleIsenabled(license, XLicense.Enums.Modules.ACS_Provisioning)

        Dim fetchUrlSequence As AutoprovConsts.fetchUrlSequence = scheme.fetchUrlSequence
        ' Branding requires both the scheme flag and the license flag, so the branded path below
        ' is taken only when both are set.
        Dim isBrand As Boolean = scheme.isBrand And license.enableBranding
        '
        Dim brandFileName As String = ""
        Dim archiveName As String = ""
        Dim checkExeName As String = ""
        Dim licenseValidation As Boolean = False
        '
        SoftwareNEW.SetValues(license, isBrand, scheme.brandId, paramsE, brandFileName, archiveName, checkExeName, licenseValidation)

        '
        Dim salt As String = ""
        Dim APRByte As Byte() = Nothing

        Dim fileBuilderFolder As String = ""
        If license.enableBranding And isBrand Then
            ' The branded path builds its parameter list from all three parameter sources and uses
            ' none of the values computed by SetValues.
            Dim listDBaprp As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
            APRByte = Software.GenerateAPR(fileBuilderFolder, templateVersion, False, scheme.GUID, listDBaprp, license)
        Else

            ' Both fetch-URL flags are True only for the exact text "1".
            Dim suppressuserPWD As Boolean = "1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", Params.paramsListDelimiter.LineBreak)
            Dim skipSIPUserInfo As Boolean = "1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", Params.paramsListDelimiter.LineBreak)

            salt = Params.GetParamValue(paramsE, "\WebApp\ParamSalt", Params.paramsListDelimiter.LineBreak)
            ' The non-branded overload receives the fetch sequence, executable name, validation
            ' flag, salt and flags; the two literal empty strings are passed unchanged.
            APRByte = Software.GenerateAPR(fileBuilderFolder, templateVersion, False, scheme.GUID, scheme.brandId, _
                                           license, fetchUrlSequence, checkExeName, licenseValidation, _
                                           salt, skipSIPUserInfo, suppressuserPWD, isACSCompiler, "", "", _
                                           isFromRequestURL, moreParams)
        End If
        Return APRByte
    End Function
#End Region


#Region "get version"

    Public Shared Function SoftwareVersionToInteger(ByVal versionInfo As System.Diagnostics.FileVersionInfo) As Integer
        Return (versionInfo.FileMajorPart * 1000000) + (versionInfo.FileMinorPart * 1000) + versionInfo.FileBuildPart
    End Function

    Public Shared Function SoftwareVersionToInteger(ByVal version As String) As Integer

        ' Parts that are missing or not numeric add nothing, so "1.x.3" gives 1000003 and "" gives
        ' 0.
        Dim v() As String = Split(version, ".")
        Dim versionInt As Integer = 0

        If v.Length > 0 AndAlso IsNumeric(v(0)) Then versionInt += CInt(v(0)) * 1000000
        If v.Length > 1 AndAlso IsNumeric(v(1)) Then versionInt += CInt(v(1)) * 1000
        If v.Length > 2 AndAlso IsNumeric(v(2)) Then versionInt += CInt(v(2))

        Return versionInt

    End Function

    Public Shared Function EnableThisVersionToBeCompiled(ByVal version As String) As Boolean
        Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version))
    End Function

    Public Shared Function EnableThisVersionToBeCompiled(ByVal version As Integer) As Boolean

        ' "6.5.3" encodes to 6005003; smaller encoded versions, including unparsable text that
        ' encodes to 0, return False.
        Dim minVersion As Integer = SoftwareVersionToInteger("6.5.3")

        Return (version >= minVersion)

    End Function

    Public Shared Function GetVersionInfo(ByVal filePath As String) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo

        If System.IO.File.Exists(filePath) Then
            Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(filePath)
            If Not versionInfo Is Nothing Then
                Dim r As New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo
                ' With no backslash, LastIndexOf returns -1, so the whole path becomes the file
                ' name.
                r.FileName = filePath.Substring(filePath.LastIndexOf("\") + 1)
                r.FilePath = filePath
                ' A missing version string is stored as an empty string, which lets the later
                ' equality match and text sort run without Nothing checks.
                r.ProductVersion = If(versionInfo.ProductVersion, "").Trim
                r.BuildNumber = If(versionInfo.FileVersion, "").Trim
                r.SoftwareVersionInt = (versionInfo.FileMajorPart * 1000000) + (versionInfo.FileMinorPart * 1000) + versionInfo.FileBuildPart
                Return r
            End If
        End If

        ' A missing file, or one with no version information, yields a default structure instead
        ' of Nothing.
        Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo

    End Function

    Public Shared Function GetVersionInfo(ByVal brandName As String, ByVal setupTemplateVersion As String, ByVal compilerValue_AlternativeSetup As String, ByVal compilerValue_SetupTemplate As String) As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo

        ' An explicit alternative setup path takes priority over the setup template path; the
        ' directory scan runs only when both are empty.
        If compilerValue_AlternativeSetup > "" Then
            'Nuovo formato: C:\NinjaAutoprovAppData\Templates\ {NomeBrand} {versionTemplate} {BuildNumberPadre}.exe
            'Il template passa il tutto come output ex: \C\:NinjaAutoprovAppData\Templates\NomeBrand 1.2.0 1.2.0.0.exe
            'Il template passa il nome del brand come: NomeBrand
            'setupTemplateVersion è come: 1.2.0/1.2.0.0
            'compilerValue_AlternativeSetup sarà come: C:\NinjaAutoprovAppData\Templates\NomeBrand 1.2.0 1.2.0.0.exe
            Return GetVersionInfo(compilerValue_AlternativeSetup)
        ElseIf compilerValue_SetupTemplate > "" Then
            'Vecchio formato: C:\NinjaAutoprovAppData\Templates\ \NomeBrand\NomeBrand 1.1.8 1.1.8.2.exe
            Return GetVersionInfo(compilerValue_SetupTemplate)
        Else

            'Verifichiamo qual'è l'ultimo  template scaricato e quindi compiliamo con quello.
            Dim templatesDirectory As System.IO.DirectoryInfo = New System.IO.DirectoryInfo("C:\NinjaAutoprovAppData\Templates\")
            ' Creating the folder keeps GetFiles from failing on a first run; an empty folder then
            ' leads to the default structure.
            If Not System.IO.Directory.Exists(templatesDirectory.FullName) Then System.IO.Directory.CreateDirectory(templatesDirectory.FullName)
            Dim templatesList As New List(Of AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo)
            For Each f As System.IO.FileInfo In templatesDirectory.GetFiles(String.Format("{0}*.exe", brandName), System.IO.SearchOption.TopDirectoryOnly)

                ' Keeps only files whose name contains brandName in any letter case and whose
                ' extension is exactly ".exe".
                If f.Name.ToLower.IndexOf(brandName.ToLower) > -1 And f.Extension.ToLower = ".exe" Then
                    Dim fInfo As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo = GetVersionInfo(f.FullName)
                    templatesList.Add(fInfo)
                End If
            Next

            'C:\NinjaAutoprovAppData\Templates\ \NumeroBrand\NumeroBrand 1.1.7 1.1.7.0.exe

            Dim defaultTemplateInfo As AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo = Nothing

            'Versione richiesta dal messaggio di notifica
            If setupTemplateVersion > "" AndAlso setupTemplateVersion.IndexOf("/") > -1 Then
                Dim aSetupTemplateVersion As String() = Split(setupTemplateVersion, "/")
                defaultTemplateInfo = templatesList.Find(Function(x) x.ProductVersion = aSetupTemplateVersion(0) And x.BuildNumber = aSetupTemplateVersion(1))
            End If

            'Tentiamo di trovare il template da utilizzare
            If Not defaultTemplateInfo Is Nothing Then

                Return defaultTemplateInfo

            ElseIf templatesList.Count > 0 Then

                ' With no requested match, the newest file by encoded version wins, and ties are
                ' broken by BuildNumber compared as text in descending order.
                Return templatesList.OrderByDescending(Function(x) x.SoftwareVersionInt).ThenByDescending(Function(x) x.BuildNumber)(0)

            Else

                Return New AutoprovLibs.v2.Structures.SoftwareTemplateFileInfo

            End If

        End If

    End Function
#End Region

End Class

End Namespace
