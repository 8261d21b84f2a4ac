Namespace AutoprovLibs.v2
Public Class Consts
    Public Class Config
        Public Class Sync
            Public Class PhoneLicenses
                Public Const TimeStamp As String = ""
                Public Const Description As String = "Phone licenses"
                ''' <summary>
                ''' The path ends in a backslash, so a file name can be appended to it directly.
                ''' </summary>
                Public Const XmlResultsFolder As String = "C:\NinjaAutoprovAppData\Sync\PhoneLicenses\"
            End Class
        End Class
    End Class
End Class
End Namespace
