Namespace AutoprovLibs.v1
Public Class JugglerLicenser
    ''' <summary>
    ''' The licence key in one normal form: trimmed, without its separators, upper case.
    ''' </summary>
    Public Shared Function GetClearCode(licenseKey As String) As String
        Return UCase(Trim(licenseKey).Replace("-", "").Replace(" ", ""))
    End Function
End Class
End Namespace
