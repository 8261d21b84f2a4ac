Namespace AutoprovLibs.v2
Public Class Resources
    ''' <summary>
    ''' The assembly's embedded resource <paramref name="name"/>, or Nothing where there is none. The
    ''' maker's crypted resources are not shipped and no PelvoLix decoder is part of this library, so a
    ''' resource asked for decrypted is Nothing too.
    ''' </summary>
    Public Shared Function GetFile(name As String, decrypt As Boolean, cryptType As PelvoLix.BufferCryptType) As Byte()
        Using s = GetType(Resources).Assembly.GetManifestResourceStream(name)
            If s Is Nothing OrElse decrypt Then Return Nothing
            Dim ms As New IO.MemoryStream
            s.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function
End Class
End Namespace

Namespace PelvoLix
Public Enum BufferCryptType
    bctBlowFish
End Enum
End Namespace
