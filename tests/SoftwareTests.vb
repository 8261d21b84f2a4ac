Imports AutoprovLibs.v2
Imports HelpersAutoprov

Public Class SoftwareTests
    Inherits HostTests

    Public Sub New(host As Host)
        MyBase.New(host)
    End Sub

    ''' <summary>
    ''' The licence the tests use: branding off, no modules, one brand.
    ''' </summary>
    Private Shared Function NewLicense() As XLicense.Lic
        ' Brand 7, named Phone and enabled, is what SetValues falls back to for archive names.
        Dim license As New XLicense.Lic
        license.Brands.Add(New XLicense.Brand With {.BrandID = 7, .BrandName = "Phone", .Enabled = True})
        Return license
    End Function

    ''' <summary>
    ''' A template exe: a built assembly (the tests' own, FileVersion 8.6.1.2, or the tools
    ''' stand-in's) copied under a template's name.
    ''' </summary>
    Public Shared Function NewTemplate(path As String, Optional source As String = "Tests.dll") As String
        ' Overwrites, so reruns and repeated template names do not fail.
        IO.File.Copy(source, path, True)
        Return path
    End Function

    <Fact>
    Public Sub SetValues_TakesABrandsCheckExeNameWithoutAThreeLetterExtension()
        ' checkExeName starts as "unchanged" to show SetValues leaves it alone for a brand.
        Dim brandFileName = "", archiveName = "", checkExeName = "unchanged", licenseValidation = False
        Dim params = "\Brand\CheckExeName=Check.exe" & vbCrLf & "\CompilerValue\ArchiveName=Arch" & vbCrLf & "\CompilerValue\LicenseValidation\Enabled=1"

        SoftwareNEW.SetValues(NewLicense(), True, 7, params, brandFileName, archiveName, checkExeName, licenseValidation)
        ' For a brand, CheckExeName=Check.exe gives a brand file name of Check, with the
        ' three-letter extension removed.
        Assert.Equal({"Check", "Arch", "unchanged"}, {brandFileName, archiveName, checkExeName})
        Assert.True(licenseValidation)

        SoftwareNEW.SetValues(NewLicense(), True, 7, "\Brand\CheckExeName=Check.json", brandFileName, archiveName, checkExeName, licenseValidation)
        ' .json is not three letters, so it is kept. With no ArchiveName, the archive falls back
        ' to the licensed brand's name, and validation is False when its key is absent.
        Assert.Equal({"Check.json", "Phone"}, {brandFileName, archiveName})
        Assert.False(licenseValidation)
    End Sub

    <Fact>
    Public Sub SetValues_NamesANonBrandByItsBrandFileNameOrTheLicensedBrand()
        Dim brandFileName = "", archiveName = "", checkExeName = "", licenseValidation = True

        SoftwareNEW.SetValues(NewLicense(), False, 7, "\CompilerValue\BrandFileName=PhoneApp", brandFileName, archiveName, checkExeName, licenseValidation)
        ' For a non-brand, the check exe name is the brand file name plus .exe, and the archive
        ' name still comes from the licence.
        Assert.Equal({"PhoneApp", "Phone", "PhoneApp.exe"}, {brandFileName, archiveName, checkExeName})
        Assert.False(licenseValidation)

        Dim license = NewLicense()
        license.Brands.Add(New XLicense.Brand With {.BrandID = 8, .BrandName = "Second", .Enabled = False})
        SoftwareNEW.SetValues(license, False, 8, "", brandFileName, archiveName, checkExeName, licenseValidation)
        ' Brand 8 is in the licence but disabled, so both names come back empty.
        Assert.Equal({"", ""}, {brandFileName, archiveName})
    End Sub

    <Fact>
    Public Sub GenerateAPR_HoldsTheSchemeWithoutTheBrandOrAcsTheLicenceDoesNotEnable()
        Dim scheme As New Structures.DB.Scheme With {.GUID = "0123456789abcdef0123456789abcdef", .brandId = 7, .isBrand = True, .ACSActive = True}
        Dim paramsE = "\CompilerValue\BrandFileName=PhoneApp" & vbCrLf & "\WebApp\ParamSalt=pepper" & vbCrLf & "\CompilerValue\SkipSIPUserPWDinFetchURL=1"

        ' 8006001 is version 8.6.1 packed as at 531. The extra params text is appended after
        ' everything else.
        Dim apr = Text.Encoding.UTF8.GetString(SoftwareNEW.GenerateAPR(NewLicense(), 8006001, scheme, paramsE, "", "\More\Param=1", True))

        Dim lines = Split(apr, vbCrLf)
        Assert.Contains("\Scheme\GUID=0123456789abcdef0123456789abcdef", lines)
        Assert.Contains("\CompilerValue\CheckExeName=PhoneApp.exe", lines)
        Assert.Contains("\WebApp\ParamSalt=pepper", lines)
        Assert.Contains("\CompilerValue\SkipSIPUserPWDinFetchURL=1", lines)
        ' The scheme asks for ACS, but the licence enables no modules, so ACS is written as 0.
        Assert.Contains("\CompilerValue\ACS=0", lines)
        Assert.Contains("\WebApp\IsFromRequestURL=1", lines)
        Assert.Equal("\More\Param=1", lines.Last())
    End Sub

    <Fact>
    Public Sub SoftwareVersionToInteger_PacksTheVersionAndSetsTheCompileMinimum()
        Assert.Equal(6005003, SoftwareNEW.SoftwareVersionToInteger("6.5.3.9"))
        Assert.Equal(6005000, SoftwareNEW.SoftwareVersionToInteger("6.5"))
        Assert.Equal(8006001, SoftwareNEW.SoftwareVersionToInteger(Diagnostics.FileVersionInfo.GetVersionInfo("Tests.dll")))
        ' 6.5.3 is the lowest version allowed to compile; 6.5.2 is refused.
        Assert.True(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.3"))
        Assert.False(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.2"))
    End Sub

    <Fact>
    Public Sub GetVersionInfo_ReadsATemplatesVersionInformation()
        Dim info = SoftwareNEW.GetVersionInfo(NewTemplate("Info 8.6.1 8.6.1.2.exe"))

        Assert.Equal({"Info 8.6.1 8.6.1.2.exe", "8.6.1", "8.6.1.2"}, {info.FileName, info.ProductVersion, info.BuildNumber})
        Assert.Equal(8006001, info.SoftwareVersionInt)
        ' A missing file gives an info with no FilePath rather than an exception.
        Assert.Null(SoftwareNEW.GetVersionInfo("missing.exe").FilePath)
    End Sub

    <Fact>
    Public Sub GetVersionInfo_ChoosesTheAlternativeThenTheTemplatePathThenTheRequestedOrNewestTemplate()
        Dim templates = "C:\NinjaAutoprovAppData\Templates\"
        IO.Directory.CreateDirectory(templates)
        Dim newest = NewTemplate(IO.Path.Combine(templates, "Chooser 8.6.1 8.6.1.2.exe"))
        Dim older = NewTemplate(IO.Path.Combine(templates, "Chooser 1.0.0 1.0.0.0.exe"), "Tools.exe")
        NewTemplate(IO.Path.Combine(templates, "Other 8.6.1 8.6.1.2.exe"))
        Dim alternative = NewTemplate("Alternative.exe")
        Dim template = NewTemplate("Template.exe")

        ' Preference order: the alternative path first, then the template path, then a search of
        ' the templates folder.
        Assert.Equal(alternative, SoftwareNEW.GetVersionInfo("Chooser", "", alternative, template).FilePath)
        Assert.Equal(template, SoftwareNEW.GetVersionInfo("Chooser", "", "", template).FilePath)
        ' The search matches only templates whose name starts with the brand, skips Other, and
        ' picks the newest version as a full path.
        Assert.Equal(IO.Path.GetFullPath(newest), SoftwareNEW.GetVersionInfo("Chooser", "", "", "").FilePath)
        Dim olderInfo = SoftwareNEW.GetVersionInfo(older)
        ' A requested version is given as ProductVersion/BuildNumber and selects the older
        ' template over the newest.
        Assert.Equal(IO.Path.GetFullPath(older), SoftwareNEW.GetVersionInfo("Chooser", $"{olderInfo.ProductVersion}/{olderInfo.BuildNumber}", "", "").FilePath)
        ' No template name starts with Nobrand, so the info has no path.
        Assert.Null(SoftwareNEW.GetVersionInfo("Nobrand", "", "", "").FilePath)
    End Sub
End Class
