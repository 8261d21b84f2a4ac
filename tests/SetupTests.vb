Imports AutoprovLibs.v2
Imports HelpersAutoprov
Imports HelpersTerziusPublic

''' <summary>
''' Drives Setup's build, patch, sign and command helpers against the tool executables in
''' C:\MiveTia\, each of which prints one result line. The tests check error texts, files on disk
''' and log files. Tests that turn on logging save a logging config first and restore the host
''' config in Finally, so later tests see logging off again.
''' </summary>
Public Class SetupTests
    Inherits HostTests

    Public Sub New(host As Host)
        MyBase.New(host)
    End Sub

    ''' <summary>
    ''' Fixes the name, app and archive arguments, so tests vary only the APR bytes, template,
    ''' scheme, params and output type. The built bytes and download name are discarded.
    ''' </summary>
    Private Shared Function Build(ByRef err As String, apr As Byte(), template As Structures.SoftwareTemplateFileInfo, scheme As String,
                                  params As String, output As Setup.OutputSotwareType, ByRef msiCreated As Boolean) As Boolean
        Dim buffSoftware As Byte() = Nothing, downloadFileName = ""
        Return Setup.BuildPhoneSfx(err, buffSoftware, downloadFileName, msiCreated, apr, "", template, scheme, "Phone", False, "PhoneApp", "PhoneArch", params, output, False)
    End Function

    <Fact>
    Public Sub BuildPhoneSfx_NotSetKeepsAnExistingExeAndReportsTheExeItCannotWrite()
        Dim scheme = Common.NewGUID(32)
        Dim template = SoftwareNEW.GetVersionInfo(SoftwareTests.NewTemplate("Setup 8.6.1 8.6.1.2.exe"))
        Dim exeBase = $"{New IO.DirectoryInfo("C:\MiveTia\Setups\" & scheme).FullName}\8.6.1___8.6.1.2___PhoneArch"
        IO.File.WriteAllText(exeBase & ".exe", "previous build")
        ' A fixed write time makes the backup name predictable: at 375 the old exe is expected
        ' under its name plus that time written as fourteen digits.
        IO.File.SetLastWriteTime(exeBase & ".exe", New Date(2025, 3, 4, 5, 6, 7))
        Host.Db("INSERT INTO ninja_files (SchemeGUID, FileName, FileBytes) VALUES (@0, 'phone.ico', @1)", scheme, New Byte() {0, 0, 1, 0})
        Dim err = "", msiCreated = False

        ' The zip stand-in stays locked, so it writes no exe and no MSI is built from it.
        Assert.False(Build(err, {1}, template, scheme, "\CompilerValue\BrandFileName=PhoneApp" & vbCrLf & "\CompilerValue\BrandDesktop=Phone Desk", Setup.OutputSotwareType.NotSet, msiCreated))

        ' The error text and missing XML show the build stops after failing to write the exe,
        ' before any MSI wrapper config is made.
        Assert.Equal("Cannot write the setup exe!", err)
        Assert.False(msiCreated)
        Assert.False(IO.File.Exists(exeBase & ".xml"))
        Assert.Equal("previous build", IO.File.ReadAllText(exeBase & "_20250304050607.exe"))
    End Sub

    <Fact>
    Public Sub BuildPhoneSfx_ReportsAnEmptyAprAMissingTemplateAndAnMsiOfAnOldTemplate()
        Dim scheme = Common.NewGUID(32)
        Dim err = "", msiCreated = False

        ' An empty APR buffer is rejected before the template is looked at.
        Assert.False(Build(err, {}, New Structures.SoftwareTemplateFileInfo, scheme, "", Setup.OutputSotwareType.EXE, msiCreated))
        Assert.Equal("APR buffer is empty!", err)

        err = ""
        ' A template path that does not exist is reported with the path in quotes.
        Assert.False(Build(err, {1}, New Structures.SoftwareTemplateFileInfo With {.FilePath = "missing.exe"}, scheme, "", Setup.OutputSotwareType.EXE, msiCreated))
        Assert.Equal("Software template: ""missing.exe"" could not be found!", err)

        err = ""
        ' A template whose version is below 8.5.0 can't be wrapped as an MSI, so MSI output is
        ' refused.
        Dim oldTemplate = SoftwareNEW.GetVersionInfo(SoftwareTests.NewTemplate("Old 1.0.0 1.0.0.0.exe", "Tools.exe"))
        Assert.False(Build(err, {1}, oldTemplate, scheme, "", Setup.OutputSotwareType.MSI, msiCreated))
        Assert.Equal("Cannot create MSI pack for versions below 8.5.0...!", err)
    End Sub

    <Fact>
    Public Sub PatchSoftwareInfo_RunsVerpatchAndLogsWhenItCannotBeStarted()
        Dim logging = Host.NewConfig()
        logging.LogSoftwarePatchInfo = True
        Config.SaveConfig(logging)
        Dim logPath = "C:\NinjaAutoprovAppData\SoftwarePatchVersion.log"
        IO.File.Delete(logPath)
        Dim exe = SoftwareTests.NewTemplate("Patched.exe")

        ' With the tool present, nothing is logged even though logging is on; the log is written
        ' only when the tool can't be started.
        Setup.PatchSoftwareInfo(exe, "8.6.1", "2", "Phone", "Phone", "Phone")
        Assert.False(IO.File.Exists(logPath))

        Dim verpatch = IO.Path.Combine("C:\MiveTia\", "verpatch.exe")
        ' Renaming the tool makes starting it fail; Finally renames it back so later tests can
        ' patch again.
        IO.File.Move(verpatch, verpatch & ".off")
        Try
            Setup.PatchSoftwareInfo(exe, "8.6.1", "2", "Phone", "Phone", "Phone")
            Assert.True(IO.File.Exists(logPath))
        Finally
            IO.File.Move(verpatch & ".off", verpatch)
            Config.SaveConfig(Host.NewConfig())
        End Try
    End Sub

    <Fact>
    Public Sub SignSoftware_UsesTheCertificateOnDiskElseTheResources()
        Dim logging = Host.NewConfig()
        logging.LogSoftwareSign = True
        Config.SaveConfig(logging)
        Dim logPath = "C:\NinjaAutoprovAppData\SoftwareSign.log"
        Dim certificate = IO.Path.Combine("C:\MiveTia\", "codesigning.pfx")
        IO.File.WriteAllText("Signed.exe", "exe")
        IO.File.WriteAllText(certificate, "certificate")
        Try
            IO.File.Delete(logPath)
            Setup.SignSoftware("Signed.exe")
            ' The tool's output line is logged, showing the certificate on disk was passed with
            ' /f.
            Assert.Contains($"signtool: signed Signed.exe with {certificate}", IO.File.ReadAllText(logPath))
            ' Signing leaves the certificate file in place.
            Assert.True(IO.File.Exists(certificate))

            ' No certificate on disk: the resources hold none either.
            IO.File.Delete(certificate)
            IO.File.Delete(logPath)
            Setup.SignSoftware("Signed.exe")
            ' Without a file on disk, SignSoftware still passes a certificate path under the tools
            ' folder, and the tool reports it missing.
            Assert.Contains("signtool: certificate not found: C:\MiveTia\", IO.File.ReadAllText(logPath))
        Finally
            Config.SaveConfig(Host.NewConfig())
        End Try
    End Sub

    <Fact>
    Public Sub ExecuteCMD_CapturesTheOutputOrTheReasonTheProcessDidNotStart()
        Dim message = ""

        ' True means only that the process started; the tool exits with 1 here, yet the message
        ' holds the start prefix and the tool's full output line.
        Assert.True(Setup.ExecuteCMD(IO.Path.Combine("C:\MiveTia\", "signtool.exe"), "sign /f ""none.pfx"" ""none.exe""", message))
        Assert.Equal($"Process started: true, process response: signtool: certificate not found: none.pfx{Environment.NewLine}", message)

        ' A missing executable returns False, and the message holds the start failure instead of
        ' any response.
        Assert.False(Setup.ExecuteCMD(IO.Path.Combine("C:\MiveTia\", "missing.exe"), "", message))
        Assert.DoesNotContain("Process started", message)
    End Sub
End Class
