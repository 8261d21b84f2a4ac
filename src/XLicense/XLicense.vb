''' <summary>
''' The product's licence: its brands, whether branding is enabled, and its modules. Nothing in this
''' library loads or makes one; the caller hands it in.
''' </summary>
Public Class XLicense
    Public Class Lic
        Public Property Brands As New List(Of Brand)
        Public Property enableBranding As Boolean
        Public Property Modules As New List(Of Enums.Modules)
    End Class

    Public Class Brand
        Public Property BrandID As Integer
        Public Property BrandName As String
        Public Property Enabled As Boolean
    End Class

    Public Class Enums
        Public Enum Modules
            ACS_Provisioning
        End Enum
    End Class

    ''' <summary>
    ''' True only where the licence holds <paramref name="module"/>.
    ''' </summary>
    Public Shared Function ModuleIsenabled(lic As Lic, [module] As Enums.Modules) As Boolean
        Return lic.Modules.Contains([module])
    End Function
End Class
