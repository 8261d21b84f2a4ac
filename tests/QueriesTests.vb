Imports AutoprovConsts
Imports AutoprovLibs.v2
Imports AutoprovSharedLibs.Structures
Imports HelpersTerziusPublic

''' <summary>
''' Runs the Queries layer against the database that the host fixture rebuilds from Schema.sql. Each
''' test inserts its own rows through Host.Db, keyed by fresh random GUIDs. It then checks what the
''' query methods read back or write. Rows from earlier tests stay in the shared database, so most
''' asserts find their rows by the GUIDs or keys made in that test.
''' </summary>
Public Class QueriesTests
    Inherits HostTests

    Public Sub New(host As Host)
        MyBase.New(host)
    End Sub

    ''' <summary>
    ''' Makes a scheme row with the given active and deleted flags, brand 7, and isBrand and
    ''' ACSActive set. Its phoneId is "phone-" plus the GUID, which lets tests look the same scheme
    ''' up both ways.
    ''' </summary>
    Private Shared Function NewScheme(active As Integer, deleted As Integer) As String
        Dim guid = Common.NewGUID(32)
        Host.Db("INSERT INTO ninja_schemes (GUID, phoneId, active, deleted, brandId, isBrand, ACSActive) VALUES (@0, @1, @2, @3, 7, 1, 1)", guid, "phone-" & guid, active, deleted)
        Return guid
    End Function

    <Fact>
    Public Sub GetScheme_FindsTheSchemeByGuidOrPhoneIdWithItsAlternativeSetupTemplate()
        Dim guid = NewScheme(1, 0)
        ' Params text is key=value lines joined by CRLF; GetScheme takes the AlternativeSetup
        ' value from the scheme's editor custom params as its alternative template.
        Host.Db("INSERT INTO ninja_params (SchemeGUID, paramsType, Params) VALUES (@0, @1, @2)", guid, ParamsTypes.EditorCustomParams,
                "\CompilerValue\Deployment=1" & vbCrLf & "\CompilerValue\AlternativeSetup=C:\Templates\Alt 9.0.0 9.0.0.1.exe")

        Dim byGuid = Queries.Scheme.GetScheme(guid, True, True)
        Assert.Equal(7, byGuid.brandId)
        Assert.True(byGuid.isBrand)
        Assert.True(byGuid.ACSActive)
        Assert.Equal("C:\Templates\Alt 9.0.0 9.0.0.1.exe", byGuid.AlternativeSetupTemplate)
        Assert.True(byGuid.HasAlternativeSetupTemplate)

        ' Passing the phoneId instead of the GUID must resolve to the same row and the same
        ' template.
        Dim byPhoneId = Queries.Scheme.GetScheme("phone-" & guid, True, True)
        Assert.Equal(guid, byPhoneId.GUID)
        Assert.Equal(byGuid.AlternativeSetupTemplate, byPhoneId.AlternativeSetupTemplate)
    End Sub

    <Fact>
    Public Sub GetScheme_AppliesTheActiveAndNotDeletedFiltersOnlyWhenAsked()
        Dim inactive = NewScheme(0, 0)
        Dim deleted = NewScheme(1, 1)

        ' The second argument demands active and the third demands not deleted. An inactive scheme
        ' is found with only the not-deleted filter; with no params row it has no alternative
        ' template.
        Assert.False(Queries.Scheme.GetScheme(inactive, False, True).HasAlternativeSetupTemplate)
        ' A deleted but active scheme is found when only the active filter is on.
        Assert.Equal(deleted, Queries.Scheme.GetScheme("phone-" & deleted, True, False).GUID)
        ' No row: the scheme is Nothing and reading its GUID fails.
        Assert.Throws(Of NullReferenceException)(Function() Queries.Scheme.GetScheme(inactive, True, False))
        ' The same scheme vanishes once the not-deleted filter is on.
        Assert.Throws(Of NullReferenceException)(Function() Queries.Scheme.GetScheme("phone-" & deleted, False, True))
    End Sub

    <Fact>
    Public Sub GetAccountCredentials_ReturnsOnlyCredentialsWithAPositiveIndex()
        Dim account = Common.NewGUID(32)
        ' Indexes 0, 1 and 2 are written, but only 1 and 2 may come back.
        For i = 0 To 2
            Host.Db("INSERT INTO ninja_account_credentials (accountGUID, CredentialsIndex, Username, Password) VALUES (@0, @1, @2, 'secret')", account, i, $"user{i}")
        Next

        Dim credentials = Queries.Accounts.GetAccountCredentials(account)

        ' Sorted before comparing, so the assert does not depend on the query's row order.
        Assert.Equal({"user1", "user2"}, credentials.Select(Function(c) c.Username).OrderBy(Function(u) u))
        Assert.All(credentials, Sub(c) Assert.Equal("secret", c.Password))
    End Sub

    <Fact>
    Public Sub GetGroupParams_ReturnsTheParamsOfAnActiveGroupOnly()
        Dim group = Common.NewGUID(32)
        Dim inactive = Common.NewGUID(32)
        ' The first row leaves active to the schema default, which must count as active for the
        ' lookup to return its params.
        Host.Db("INSERT INTO ninja_groups (GUID, Params) VALUES (@0, @1)", group, "\Group\Name=Sales")
        Host.Db("INSERT INTO ninja_groups (GUID, Params, active) VALUES (@0, @1, 0)", inactive, "\Group\Name=Old")

        Assert.Equal("\Group\Name=Sales", Queries.Params.GetGroupParams(group))
        ' An inactive group yields Nothing, not an empty string.
        Assert.Null(Queries.Params.GetGroupParams(inactive))
    End Sub

    <Fact>
    Public Sub GetParams_ReadsASchemesParamsAndFallsBackToTheGlobalErrorText()
        Dim scheme = NewScheme(1, 0)
        Host.Db("INSERT INTO ninja_params (SchemeGUID, paramsType, Params) VALUES (@0, @1, @2)", scheme, ParamsTypes.EditorCustomParams, "\Editor\Title=Phone")
        ' A global error row has no SchemeGUID, so it applies to every scheme without its own
        ' error params.
        Host.Db("INSERT INTO ninja_params (paramsType, messageType, Params) VALUES (@0, @1, 'global error')", ParamsTypes.ErrorParams, MessageTypes.GlobalError)

        Assert.Equal("\Editor\Title=Phone", Queries.Params.GetParams(scheme, "", ParamsTypes.EditorCustomParams, MessageTypes.NotSet))
        ' The scheme has no error params, so even a NotSet request falls back to the GlobalError
        ' text.
        Assert.Equal("global error", Queries.Params.GetParams(scheme, "", ParamsTypes.ErrorParams, MessageTypes.NotSet))

        Host.Db("INSERT INTO ninja_params (paramsType, messageType, Params) VALUES (@0, @1, 'not set error')", ParamsTypes.ErrorParams, MessageTypes.NotSet)
        ' Once a NotSet error row exists, a request with no scheme and NotSet gets that row
        ' instead.
        Assert.Equal("not set error", Queries.Params.GetParams("", "", ParamsTypes.ErrorParams, MessageTypes.NotSet))
    End Sub

    <Fact>
    Public Sub GetRequestCustomers_ReturnsTheRequestCustomers()
        Dim guid = Common.NewGUID(32)
        Host.Db("INSERT INTO ninja_keys_request_customers (GUID, CustomerNumber, Company) VALUES (@0, 'C-100', 'Contoso')", guid)

        ' Filtered by this test's GUID because customers from other tests are in the same table.
        Dim customer = Queries.Licencing.GetRequestCustomers().Single(Function(c) c.GUID = guid)

        Assert.Equal("C-100", customer.CustomerNumber)
        Assert.Equal("Contoso", customer.Company)
    End Sub

    ''' <summary>
    ''' The customer GUID is a fixed marker, so a later read shows whether SaveLicenseCode wrote it.
    ''' </summary>
    Private Shared Function NewLicenseCode(key As String) As LicenseCode
        Return New LicenseCode With {.GUID = Common.NewGUID(32), .LicenseKey = key, .CustomerGUID = "customer", .Company = "Contoso",
            .IsActive = True, .LicenseCounter = 5, .ValidUntil = New Date(2030, 1, 31)}
    End Function

    <Fact>
    Public Sub GetLicnseCode_FindsAKeyWrittenInAnotherFormWithItsPhoneIDs()
        Dim key = Common.NewGUID(16).ToUpper()
        Queries.Licencing.SaveLicenseCode(NewLicenseCode(key), False)
        Dim phones = {"phone-a", "phone-b"}.Select(Function(p) New LicenseCodesPhoneID With {.LicenseKey = key, .PhoneID = p, .PhoneStatus = 1}).ToList()
        Assert.True(Queries.Licencing.SaveLicenseCodePhoneIDs(phones))

        ' The key is looked up padded with spaces, with its first eight characters lower-cased and
        ' a hyphen after them, e.g. ABCDEFGH12345678 as " abcdefgh-12345678 ". It must still
        ' match, so GetLicnseCode normalizes its input.
        Dim code = Queries.Licencing.GetLicnseCode($" {key.Substring(0, 8).ToLower()}-{key.Substring(8)} ")

        Assert.Equal(key, code.LicenseKey)
        Assert.True(code.IsActive)
        Assert.Equal(New Date(2030, 1, 31), code.ValidUntil)
        ' Phone IDs are sorted because the query's order is not fixed; the expected list is
        ' already in order.
        Assert.Equal(phones.Select(Function(p) p.PhoneID), code.LicenseCodesPhoneIDs.Select(Function(p) p.PhoneID).OrderBy(Function(p) p))
    End Sub

    <Fact>
    Public Sub SaveLicenseCode_WritesTheCustomerGuidsOnlyForAnInternalRequestAndUpdatesByGuid()
        Dim extern = NewLicenseCode(Common.NewGUID(16).ToUpper())
        Dim intern = NewLicenseCode(Common.NewGUID(16).ToUpper())

        Assert.True(Queries.Licencing.SaveLicenseCode(extern, False))
        Assert.True(Queries.Licencing.SaveLicenseCode(intern, True))
        ' Saved as an external request, the customer GUID stays unwritten and reads back as
        ' Nothing.
        Assert.Null(Queries.Licencing.GetLicnseCode(extern.LicenseKey).CustomerGUID)
        Assert.Equal("customer", Queries.Licencing.GetLicnseCode(intern.LicenseKey).CustomerGUID)

        extern.Company = "Fabrikam"
        ' A second save of the same object, with the same GUID, must update the row rather than
        ' add one; the GUID and new company name are checked on read-back.
        Assert.True(Queries.Licencing.SaveLicenseCode(extern, False))
        Dim saved = Queries.Licencing.GetLicnseCode(extern.LicenseKey)
        Assert.Equal(extern.GUID, saved.GUID)
        Assert.Equal("Fabrikam", saved.Company)
    End Sub

    <Fact>
    Public Sub SaveLicenseCodePhoneIDs_UpdatesThePhoneIDsItReadAndReturnsFalseForAnEmptyList()
        Dim key = Common.NewGUID(16).ToUpper()
        Queries.Licencing.SaveLicenseCode(NewLicenseCode(key), False)
        Queries.Licencing.SaveLicenseCodePhoneIDs(New List(Of LicenseCodesPhoneID) From {New LicenseCodesPhoneID With {.LicenseKey = key, .PhoneID = "phone-a"}})
        Dim phones = Queries.Licencing.GetLicnseCode(key).LicenseCodesPhoneIDs
        ' Rows read back from GetLicnseCode carry their identity, so saving them changes the
        ' status in place.
        phones(0).PhoneStatus = 2

        Assert.True(Queries.Licencing.SaveLicenseCodePhoneIDs(phones))

        Assert.Equal(2, Queries.Licencing.GetLicnseCode(key).LicenseCodesPhoneIDs.Single().PhoneStatus)
        ' An empty list writes nothing and returns False.
        Assert.False(Queries.Licencing.SaveLicenseCodePhoneIDs(New List(Of LicenseCodesPhoneID)))
    End Sub
End Class
