Imports System.Web
Imports AutoprovLibs.v2

''' <summary>
''' Plays the web host's part (an HttpContext with its application state, the app data folder, the
''' database connection) and builds a phone's setup as a page does.
''' Usage: Example.exe "connection string" phoneId
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' The three-argument SimpleWorkerRequest made two lines down takes the application's
        ' physical and virtual paths from these AppDomain entries, so they must be set before it
        ' is built: the current directory with a trailing slash, and "/" as the root.
        AppDomain.CurrentDomain.SetData(".appPath", Environment.CurrentDirectory & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' An empty page and query with output discarded gives code that reads HttpContext.Current
        ' a request context outside a web server.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", IO.TextWriter.Null))
        ' Log writes its files into this folder and drops any failure silently, so without it
        ' every log line would be lost; CreateDirectory does nothing if the folder already exists.
        IO.Directory.CreateDirectory("C:\NinjaAutoprovAppData")

        Dim newConfig As New Structures.Config
        ' Both args(0) and args(1) must be given; with fewer arguments Main ends in an
        ' IndexOutOfRangeException.
        newConfig.dbConnections.Add(New Structures.Config.dbConnection With {.ID = "main", .ConnectionString = args(0)})
        Console.WriteLine($"SaveConfig: {Config.SaveConfig(newConfig)}")
        ' Reading the saved config back and printing its connection count checks that the save
        ' took effect.
        Console.WriteLine($"GetConfig: {Config.GetConfig(True, 0).dbConnections.Count} connection(s)")
        ' SQL2 runs every query on Connections(0), so this must be set before the scheme and
        ' params lookups below.
        HelpersTerziusPublic.SQL2.Connections = Config.GenericConverters.ConvertDbConnections(True)

        Dim scheme = Queries.Scheme.GetScheme(args(1), True, True)
        Console.WriteLine($"Scheme: {scheme.GUID}, alternative setup template: {scheme.AlternativeSetupTemplate}")
        Dim params = Queries.Params.GetParams(scheme.GUID, "", AutoprovConsts.ParamsTypes.EditorCustomParams, AutoprovConsts.MessageTypes.NotSet)

        ' The licence the host hands in: branding off, no modules.
        Dim license As New XLicense.Lic
        ' enableBranding is left False, so isBrand on the next line is False whatever
        ' scheme.isBrand holds.
        license.Brands.Add(New XLicense.Brand With {.BrandID = scheme.brandId, .BrandName = "Phone", .Enabled = True})
        Dim isBrand = scheme.isBrand And license.enableBranding
        ' These four are ByRef outputs that SetValues fills and BuildPhoneSfx then reads.
        Dim brandFileName = "", archiveName = "", checkExeName = "", licenseValidation = False
        HelpersAutoprov.SoftwareNEW.SetValues(license, isBrand, scheme.brandId, params, brandFileName, archiveName, checkExeName, licenseValidation)

        Dim template = HelpersAutoprov.SoftwareNEW.GetVersionInfo(brandFileName, "", scheme.AlternativeSetupTemplate, "")
        Console.WriteLine($"Template: {template.FilePath} {template.ProductVersion} ({template.BuildNumber})")
        Dim apr = HelpersAutoprov.SoftwareNEW.GenerateAPR(license, template.SoftwareVersionInt, scheme, params, "", "", False)
        Console.WriteLine($"APR:{vbCrLf}{Text.Encoding.UTF8.GetString(apr)}")

        Dim err = "", buffSoftware As Byte() = Nothing, downloadFileName = "", msiCreated = False
        Dim built = Setup.BuildPhoneSfx(err, buffSoftware, downloadFileName, msiCreated, apr, "", template, scheme.GUID, "Phone", isBrand,
                                        brandFileName, archiveName, params, Setup.OutputSotwareType.NotSet, False)
        ' err > "" is True only for a non-empty string, so an empty or Nothing err adds no error
        ' text.
        Console.WriteLine($"BuildPhoneSfx: {built}, MSI wrapper run: {msiCreated}{If(err > "", ", error: " & err, "")}")
        ' The process exit code is 0 when the build succeeded and 1 otherwise.
        Return If(built, 0, 1)
    End Function
End Module
