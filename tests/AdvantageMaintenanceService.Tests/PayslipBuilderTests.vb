Public Class PayslipBuilderTests

    ''' <summary>
    ''' The template holds nine payment rows (0 to 8), the slots that the payslip fills.
    ''' </summary>
    <Fact>
    Public Sub TemplateHoldsNinePaymentRows()
        Dim template As String = PayslipBuilder.GetPayslipTemplate()
        Assert.Contains(StringResolver.ResolveString(-722457836) & 8 & StringResolver.ResolveString(-722458386), template)
        Assert.DoesNotContain(StringResolver.ResolveString(-722457836) & 9 & StringResolver.ResolveString(-722458386), template)
    End Sub

End Class
