''' <summary>
''' No licence file ships, so every request for MuPAL's licence is refused, and at run time
''' without a message box.
''' </summary>
Public Class LicenseTests

    <Fact>
    Public Sub ValidateRefusesWithLicenseException()
        Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(MuPAL)))
        Assert.Throws(Of LicenseException)(Function() LicenseManager.Validate(GetType(MuPAL), New MuPAL()))
    End Sub

    <Fact>
    Public Sub IsValidReturnsFalse()
        Assert.False(LicenseManager.IsValid(GetType(MuPAL)))
        Dim license As License = Nothing
        Assert.False(LicenseManager.IsValid(GetType(MuPAL), New MuPAL(), license))
        Assert.Null(license)
    End Sub

End Class
