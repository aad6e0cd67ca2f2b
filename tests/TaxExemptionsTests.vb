Imports NorreLio.Palladium.Common.Tax
Imports Xunit

Public Class TaxExemptionsTests

    <Fact>
    Public Sub ExemptionListFindsNamesIgnoringCase()
        Dim exemptions As New clTaxExemptions
        Assert.False(exemptions.IsExempt("GST"))
        exemptions.Add("GST")
        Dim pst As New clTaxExemption
        pst.TaxDefName = "PST"
        Assert.Same(pst, exemptions.Add(pst))
        Assert.Equal("GST", exemptions(0).TaxDefName)
        Assert.Same(pst, exemptions("pst"))
        Assert.Null(exemptions("HST"))
        Assert.True(exemptions.IsExempt("gst"))
        Assert.True(exemptions.IsExempt("Pst"))
        Assert.False(exemptions.IsExempt("HST"))
    End Sub

End Class
