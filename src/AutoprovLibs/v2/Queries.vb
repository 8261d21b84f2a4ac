' Builds SQL filter strings for scheme, account, parameter and licensing tables and runs them
' through the SQL2 helper, mapping result rows onto typed structures. Table names come from the
' private dbt class, and every caller-supplied string placed inside a quoted literal passes
' through SqlValue first. GetScheme depends on GetParams to fill the alternative setup template,
' and GetParams calls itself once to fall back to the global error parameters. The save methods
' build FieldValue lists that SQL2 writes keyed on the GUID column.
Imports HelpersTerziusPublic

Namespace AutoprovLibs.v2
Public Class Queries
    ''' <summary>
    ''' Resolves each table name once through HelpersAutoprov.DB.GetTableName when the class's
    ''' shared fields are initialized; later queries reuse these strings.
    ''' </summary>
    Private Class dbt
        Friend Shared Agents As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_agents)
        Friend Shared Schemes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_schemes)
        Friend Shared Files As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_files)
        Friend Shared Groups As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_groups)
        Friend Shared Accounts As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_accounts)
        Friend Shared AccountCredentials As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_account_credentials)
        Friend Shared Params As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_params)
        Friend Shared PollReload As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_reload)
        Friend Shared PollMessages As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_poll_messages)
        Friend Shared MessageEditor As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_message_editor)

        Friend Shared LicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Friend Shared LicenseCodesParams As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_params)
        Friend Shared LicenseCodesPhoneIDs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids)
        Friend Shared LicenseCodesLogs As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_logs)
        Friend Shared LicenseCodesPhoneIDsDeletes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_phoneids_deletes)
        Friend Shared NinjaKeysRequestCustomers As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_request_customers)

    End Class

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a single-quoted SQL literal, e.g. a'b
    ''' becomes a''b; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlValue(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Public Class Scheme

        ''' <summary>
        ''' Returns the scheme row matching the argument, optionally limited to active and
        ''' non-deleted rows, with its alternative setup template read from the scheme's editor
        ''' custom parameters.
        ''' </summary>
        Public Shared Function GetScheme(phoneId As String, mustBeActive As Boolean, mustBeNotDeleted As Boolean) As Structures.DB.Scheme

            Dim whereString As New ArrayList
            ' The argument may be either the scheme GUID or a phone ID, so both columns are
            ' compared with the same escaped value, in parentheses so that the filters below hold
            ' for either.
            whereString.Add($"(GUID='{SqlValue(phoneId)}' OR phoneId='{SqlValue(phoneId)}')")

            ' Each flag adds one more condition, so with both set the filter reads (GUID=... OR
            ' phoneId=...) AND active=1 AND deleted=0 once the parts are joined.
            If mustBeActive Then whereString.Add("active=1")
            If mustBeNotDeleted Then whereString.Add("deleted=0")


            Dim whereS = Common.ArrayToString(whereString, " AND ")
            Dim row = SQL2.SELECT_ROW_FROM_TABLE(dbt.Schemes, whereS, True)
            Dim gScheme = HelpersTerziusPublic.Data.DataRowToGeneric(Of Structures.DB.Scheme)(row)

            ' The lookup uses the GUID from the row just read, not the argument, so it also works
            ' when a phone ID was passed; the message type is NotSet because only ErrorParams
            ' queries use it.
            Dim paramsString = Params.GetParams(gScheme.GUID, "", AutoprovConsts.ParamsTypes.EditorCustomParams, AutoprovConsts.MessageTypes.NotSet)
            Dim p As New libParams(paramsString)
            gScheme.AlternativeSetupTemplate = libParams.GetParamValue(p.AprParams, "\CompilerValue\AlternativeSetup")
            ' The flag is True only when the extracted template text is non-empty.
            gScheme.HasAlternativeSetupTemplate = gScheme.AlternativeSetupTemplate > ""

            Return gScheme
        End Function
    End Class

    Public Class Accounts
        ''' <summary>
        ''' Rows with CredentialsIndex 0 or below are left out, so only positively indexed
        ''' credentials are returned.
        ''' </summary>
        Public Shared Function GetAccountCredentials(accountGUID As String) As List(Of Structures.DB.AccountCredentials)
            Dim whereS As String = $"accountGUID='{SqlValue(accountGUID)}' AND CredentialsIndex>0"

            Dim dTable As DataTable = SQL2.SELECT_FROM_TABLE(dbt.AccountCredentials, whereS, "")

            Return HelpersTerziusPublic.Data.DataTableToList(Of Structures.DB.AccountCredentials)(dTable)
        End Function
    End Class

    Public Class Params

        Public Shared Function GetGroupParams(groupGUID As String) As String
            ' Reads the Params column of the matching active, non-deleted group as a string.
            Dim whereS As String = $"active=1 AND Deleted=0 AND GUID='{SqlValue(groupGUID)}'"
            Return CStr(SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Groups, "Params", whereS, GetType(String)))
        End Function

        ''' <summary>
        ''' Returns the Params text for one parameter type from active, non-deleted rows; error
        ''' parameters are chosen by message type and all others by scheme GUID, so the other
        ''' argument is ignored in each case.
        ''' </summary>
        Public Shared Function GetParams(schemeGUID As String, lcid As String, paramsType As AutoprovConsts.ParamsTypes, messageType As AutoprovConsts.MessageTypes) As String
            Dim whereArr As New ArrayList
            whereArr.Add("Deleted=0")
            whereArr.Add("active=1")
            whereArr.Add($"paramsType={CInt(paramsType)}")

            If paramsType = AutoprovConsts.ParamsTypes.ErrorParams Then
                'the error params should the messageType be queried
                whereArr.Add($"messageType={CInt(messageType)}")
            Else
                whereArr.Add($"SchemeGUID='{SqlValue(schemeGUID)}'")
            End If

            Dim whereS = Common.ArrayToString(whereArr, " AND ")
            Dim params As String = CStr(SQL2.SELECT_SCALAR_FROM_TABLE(dbt.Params, "Params", whereS, GetType(String)))

            ' When a specific message type has no error parameters, the query is repeated for
            ' GlobalError; the recursion stops there because the inner call's message type is
            ' GlobalError. In Visual Basic a Nothing string also compares equal to an empty one,
            ' so a Nothing result falls back too.
            If params = "" And paramsType = AutoprovConsts.ParamsTypes.ErrorParams And Not messageType = AutoprovConsts.MessageTypes.GlobalError Then
                params = GetParams("", "0", AutoprovConsts.ParamsTypes.ErrorParams, AutoprovConsts.MessageTypes.GlobalError)
            End If

            Return params
        End Function
    End Class

    Public Class Licencing

        ''' <summary>
        ''' Reads the whole request customers table with no filter.
        ''' </summary>
        Public Shared Function GetRequestCustomers() As List(Of Structures.DB.ninja_keys_request_customers)
            Dim dTable As DataTable = SQL2.SELECT_FROM_TABLE(dbt.NinjaKeysRequestCustomers, "", "")

            Return HelpersTerziusPublic.Data.DataTableToList(Of Structures.DB.ninja_keys_request_customers)(dTable)
        End Function

        Public Shared Function GetLicnseCode(licenseKey As String) As AutoprovSharedLibs.Structures.LicenseCode
            ' The key is normalized through GetClearCode first, so the row lookup and the phone ID
            ' query below use the same form of the key.
            licenseKey = v1.JugglerLicenser.GetClearCode(licenseKey)

            ' Fetches the license row by its LicenseKey column, then attaches all phone ID rows
            ' stored under the same key.
            Dim dRow As DataRow = SQL2.SELECT_ROW_FROM_TABLE(dbt.LicenseCodes, licenseKey, "LicenseKey", "")
            Dim s As AutoprovSharedLibs.Structures.LicenseCode = HelpersTerziusPublic.Data.DataRowToGeneric(Of AutoprovSharedLibs.Structures.LicenseCode)(dRow)

            Dim whereS As String = $"LicenseKey='{SqlValue(licenseKey)}'"
            Dim phoneIDs As DataTable = SQL2.SELECT_FROM_TABLE(dbt.LicenseCodesPhoneIDs, whereS, "")

            s.LicenseCodesPhoneIDs = HelpersTerziusPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(phoneIDs)

            Return s
        End Function

        ''' <summary>
        ''' Builds the column list for one license row and saves it keyed on GUID, returning
        ''' SaveRow's result.
        ''' </summary>
        Public Shared Function SaveLicenseCode(licenseCode As AutoprovSharedLibs.Structures.LicenseCode, licensingUseInternRequest As Boolean) As Boolean
            Dim fValues As New List(Of HelpersTerziusPublic.SQL2.FieldValue)

            ' The four customer and shop GUID columns are included only for internal requests;
            ' otherwise they are left out of the field list and not written.
            If licensingUseInternRequest Then
                fValues.Add(New SQL2.FieldValue("CustomerGUID", licenseCode.CustomerGUID))
                fValues.Add(New SQL2.FieldValue("ShopCustomerGUID", licenseCode.ShopCustomerGUID))
                fValues.Add(New SQL2.FieldValue("ShopInvoiceGUID", licenseCode.ShopInvoiceGUID))
                fValues.Add(New SQL2.FieldValue("ShopArticleGUID", licenseCode.ShopArticleGUID))
            End If

            fValues.Add(New SQL2.FieldValue("CustomerNumber", licenseCode.CustomerNumber))
            fValues.Add(New SQL2.FieldValue("InvoiceNumber", licenseCode.InvoiceNumber))
            fValues.Add(New SQL2.FieldValue("SchemeGUID", licenseCode.SchemeGUID))
            fValues.Add(New SQL2.FieldValue("BrandID", licenseCode.BrandID))
            fValues.Add(New SQL2.FieldValue("RequestedOn", licenseCode.RequestedOn))
            fValues.Add(New SQL2.FieldValue("LicenseKey", licenseCode.LicenseKey))
            fValues.Add(New SQL2.FieldValue("LicenseCounter", licenseCode.LicenseCounter))
            fValues.Add(New SQL2.FieldValue("Factor", licenseCode.Factor))
            ' Boolean flags are stored as 1 or 0.
            fValues.Add(New SQL2.FieldValue("IsActive", IIf(licenseCode.IsActive, 1, 0)))
            fValues.Add(New SQL2.FieldValue("IsTestKey", IIf(licenseCode.IsTestKey, 1, 0)))
            fValues.Add(New SQL2.FieldValue("LicenseDate", licenseCode.LicenseDate))
            fValues.Add(New SQL2.FieldValue("ValidUntil", licenseCode.ValidUntil))
            fValues.Add(New SQL2.FieldValue("Firstname", licenseCode.Firstname))
            fValues.Add(New SQL2.FieldValue("Lastname", licenseCode.Lastname))
            fValues.Add(New SQL2.FieldValue("Company", licenseCode.Company))
            fValues.Add(New SQL2.FieldValue("CustomerNumber2", licenseCode.CustomerNumber2))
            fValues.Add(New SQL2.FieldValue("RoboTimeStamp", licenseCode.RoboTimeStamp))


            Return SQL2.SaveRow(dbt.LicenseCodes, fValues, "GUID", licenseCode.GUID, False)
        End Function

        Public Shared Function SaveLicenseCodePhoneIDs(phoneIDs As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)) As Boolean
            ' An empty list returns False without touching the database; a Nothing list would
            ' throw here.
            If phoneIDs.Count = 0 Then
                Return False
            End If

            Dim fValues As New List(Of List(Of HelpersTerziusPublic.SQL2.FieldValue))

            ' Each phone ID becomes its own field list, including its GUID, which UpdateMultiRows
            ' uses as the String-typed key column.
            For Each p In phoneIDs
                Dim fv As New List(Of HelpersTerziusPublic.SQL2.FieldValue)

                fv.Add(New SQL2.FieldValue("GUID", p.GUID))
                fv.Add(New SQL2.FieldValue("LicenseKey", p.LicenseKey))
                fv.Add(New SQL2.FieldValue("PhoneId", p.PhoneID))
                fv.Add(New SQL2.FieldValue("MD5", p.MD5))
                fv.Add(New SQL2.FieldValue("PhoneStatus", p.PhoneStatus))
                fv.Add(New SQL2.FieldValue("SoftwareVersion", p.SoftwareVersion))
                fv.Add(New SQL2.FieldValue("LocalIP", p.LocalIP))
                fv.Add(New SQL2.FieldValue("WinUser", p.WinUser))
                fv.Add(New SQL2.FieldValue("LastVersionUpdate", p.LastVersionUpdate))
                fv.Add(New SQL2.FieldValue("CreatedDate", p.CreatedDate))
                fv.Add(New SQL2.FieldValue("RoboTimeStamp", p.RoboTimeStamp))

                fValues.Add(fv)
            Next


            Dim updatedRows As Integer = 0
            ' The result is True only when updatedRows, passed to UpdateMultiRows, comes back
            ' above zero.
            SQL2.UpdateMultiRows(dbt.LicenseCodesPhoneIDs, fValues, "GUID", GetType(String), updatedRows)

            Return updatedRows > 0
        End Function
    End Class

End Class
End Namespace
