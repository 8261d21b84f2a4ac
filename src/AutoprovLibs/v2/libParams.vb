Namespace AutoprovLibs.v2
''' <summary>
''' A params text (one \Section\Name=value item a line) read into its items.
''' </summary>
Public Class libParams
    Public Property AprParams As List(Of HelpersAutoprov.PhoneParams.AprParam)

    Public Sub New(paramsText As String)
        AprParams = HelpersAutoprov.PhoneParams.GetDbAprParams(paramsText, "", "")
    End Sub

    ''' <summary>
    ''' The value of <paramref name="key"/>, compared without regard to case; "" where it is absent.
    ''' </summary>
    Public Shared Function GetParamValue(aprParams As List(Of HelpersAutoprov.PhoneParams.AprParam), key As String) As String
        Dim p = aprParams.Find(Function(x) String.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase))
        Return If(p Is Nothing, "", p.Value)
    End Function
End Class
End Namespace
