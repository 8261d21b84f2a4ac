Namespace HelpersAutoprov
Public Class Params
    Public Enum paramsListDelimiter
        LineBreak
    End Enum

    ''' <summary>
    ''' The value of <paramref name="key"/> in a params text of one \Section\Name=value item a line
    ''' (all after the first "="); "" where the key is absent.
    ''' </summary>
    Public Shared Function GetParamValue(paramsText As String, key As String, delimiter As paramsListDelimiter) As String
        Return AutoprovLibs.v2.libParams.GetParamValue(PhoneParams.GetDbAprParams(paramsText, "", ""), key)
    End Function
End Class

Public Class PhoneParams
    Public Class AprParam
        Public Property Key As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' The items of the three params texts in that order; a key already taken is not added again.
    ''' </summary>
    Public Shared Function GetDbAprParams(paramsE As String, paramsG As String, moreParams As String) As List(Of AprParam)
        Dim list As New List(Of AprParam)
        For Each line In Split($"{paramsE}{vbLf}{paramsG}{vbLf}{moreParams}", vbLf)
            Dim i = line.IndexOf("=")
            If i < 1 Then Continue For
            Dim key = line.Substring(0, i).Trim()
            If Not list.Exists(Function(x) String.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase)) Then
                list.Add(New AprParam With {.Key = key, .Value = line.Substring(i + 1).TrimEnd(vbCr)})
            End If
        Next
        Return list
    End Function
End Class
End Namespace
