Namespace AutoprovLibs.v2.Structures
''' <summary>
''' The application's configuration, kept in C:\NinjaAutoprovAppData\config.ini as XML.
''' </summary>
Public Class Config
    Public Property AppInit As Boolean
    Public Property AppCheckDB As Boolean
    ''' <summary>
    ''' Created with New, so a fresh Config has an empty list rather than Nothing, and Program adds
    ''' to it directly.
    ''' </summary>
    Public Property dbConnections As New List(Of dbConnection)
    Public Property AutoBackup As Boolean
    Public Property AutoBackupTimer As Integer
    Public Property PollCounterTimer As Integer
    Public Property DbBackupEnabled As Boolean
    Public Property DbBackupTimer As Integer
    Public Property DbBackupMaxCount As Integer
    Public Property LogLicenseValidation As Boolean
    Public Property LogSoftwareSign As Boolean
    Public Property LogSoftwarePatchInfo As Boolean
    ''' <summary>
    ''' Starts as an empty list, like dbConnections.
    ''' </summary>
    Public Property ServerSyncs As New List(Of ServerSync)

    Public Class ServerSync
        Public Property Enabled As Boolean
        Public Property Type As Integer
        Public Property TimeStamp As String
        Public Property Description As String
        Public Property IsBgTask As Boolean
        Public Property BgTaskTimerInMinutes As Integer
        Public Property SaveXmlResults As Boolean
        Public Property XmlResultsFolder As String
    End Class

    ''' <summary>
    ''' Holds the same four fields as SQL2.DB_Connection, but Type is a plain Integer here rather
    ''' than dbTypes.
    ''' </summary>
    Public Class dbConnection
        Public Property Index As Integer
        Public Property ID As String
        Public Property Type As Integer
        Public Property ConnectionString As String
    End Class
End Class

''' <summary>
''' Program prints FilePath, ProductVersion and BuildNumber and passes SoftwareVersionInt to
''' GenerateAPR as the template version.
''' </summary>
Public Class SoftwareTemplateFileInfo
    Public Property FileName As String
    Public Property FilePath As String
    Public Property ProductVersion As String
    Public Property BuildNumber As String
    Public Property SoftwareVersionInt As Integer
End Class
End Namespace

Namespace AutoprovLibs.v2.Structures.DB
''' <summary>
''' A row of ninja_schemes; the alternative setup template comes from its editor custom params.
''' </summary>
Public Class Scheme
    ''' <summary>
    ''' When Data.DataRowToGeneric fills this type, it matches columns to properties by name without
    ''' regard to case, and a property with no column or a DBNull value keeps its default.
    ''' </summary>
    Public Property GUID As String
    Public Property PhoneId As String
    Public Property ACSActive As Boolean
    ''' <summary>
    ''' DataRowToGeneric turns the integer column into this enum through Enum.ToObject, so an
    ''' unlisted number is kept as a raw enum value.
    ''' </summary>
    Public Property fetchUrlSequence As AutoprovConsts.fetchUrlSequence
    ''' <summary>
    ''' Program ANDs this with the licence's enableBranding before it treats the scheme as branded.
    ''' </summary>
    Public Property isBrand As Boolean
    Public Property brandId As Integer
    Public Property AlternativeSetupTemplate As String
    Public Property HasAlternativeSetupTemplate As Boolean
End Class

Public Class File
    Public Property FileName As String
    Public Property FileBytes As Byte()
End Class

Public Class AccountCredentials
    Public Property AccountGUID As String
    Public Property CredentialsIndex As Integer
    Public Property Username As String
    Public Property Password As String
End Class

Public Class ninja_keys_request_customers
    Public Property GUID As String
    Public Property CustomerNumber As String
    Public Property Company As String
End Class
End Namespace
