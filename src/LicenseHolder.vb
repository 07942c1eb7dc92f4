''' <summary>
''' Keeps one shared slot typed for a license granted by LicenseProviderForMuPAL.
''' </summary>
Friend Class LicenseHolder

    Private Shared currentLicense As LicenseProviderForMuPAL.ProviderLicense

    Public Sub New()
    End Sub

End Class
