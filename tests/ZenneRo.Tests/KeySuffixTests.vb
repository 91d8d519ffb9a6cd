Public Class KeySuffixTests

    ''' <summary>
    ''' The loader, the workers and the port key read per-company settings under the suffix the
    ''' settings are registered with: none for company 0, the registration separator and n after.
    ''' </summary>
    <Fact>
    Public Sub PerCompanyKeysAreReadUnderTheRegisteredSuffix()
        Assert.Equal(String.Empty, CompanySettings.BuildKeySuffix(0))
        Assert.Equal(StringTable.GetString(-54312585) & "12", CompanySettings.BuildKeySuffix(12))
    End Sub

End Class
