Namespace AutoprovSharedLibs.Structures
''' <summary>
''' A row of ninja_keys_license_codes with its phone IDs.
''' </summary>
Public Class LicenseCode
    ''' <summary>
    ''' Each Date property is a value type, so an unset one holds Date's default rather than
    ''' Nothing.
    ''' </summary>
    Public Property GUID As String
    Public Property CustomerGUID As String
    Public Property ShopCustomerGUID As String
    Public Property ShopInvoiceGUID As String
    Public Property ShopArticleGUID As String
    Public Property CustomerNumber As String
    Public Property InvoiceNumber As String
    Public Property SchemeGUID As String
    Public Property BrandID As Integer
    Public Property RequestedOn As Date
    ''' <summary>
    ''' The same LicenseKey field appears on every LicenseCodesPhoneID row in LicenseCodesPhoneIDs
    ''' below.
    ''' </summary>
    Public Property LicenseKey As String
    Public Property LicenseCounter As Integer
    Public Property Factor As Integer
    Public Property IsActive As Boolean
    Public Property IsTestKey As Boolean
    Public Property LicenseDate As Date
    Public Property ValidUntil As Date
    Public Property Firstname As String
    Public Property Lastname As String
    Public Property Company As String
    Public Property CustomerNumber2 As String
    Public Property RoboTimeStamp As Date
    ''' <summary>
    ''' Created with New, so a new LicenseCode always has an empty list to add phone IDs to.
    ''' </summary>
    Public Property LicenseCodesPhoneIDs As New List(Of LicenseCodesPhoneID)
End Class

''' <summary>
''' A row of ninja_keys_license_codes_phoneids.
''' </summary>
Public Class LicenseCodesPhoneID
    Public Property GUID As String
    Public Property LicenseKey As String
    Public Property PhoneID As String
    Public Property MD5 As String
    Public Property PhoneStatus As Integer
    Public Property SoftwareVersion As String
    Public Property LocalIP As String
    Public Property WinUser As String
    Public Property LastVersionUpdate As Date
    Public Property CreatedDate As Date
    Public Property RoboTimeStamp As Date
End Class
End Namespace
