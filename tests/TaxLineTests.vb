Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports NorreLio.Palladium.Common.Tax
Imports Xunit

Public Class TaxLineTests

    Private ReadOnly Codes As clTaxCodes = LoadCodes(PL_TaxType.Sales)

    Private Function NewLine(ByVal code As String, ByVal amount As Decimal, Optional ByVal sourceExempt As String = "", Optional ByVal itemExempt As String = "") As clTaxLine
        Dim source As New clTaxExemptions
        Dim item As New clTaxExemptions
        If sourceExempt <> "" Then source.Add(sourceExempt)
        If itemExempt <> "" Then item.Add(itemExempt)
        Dim line As New clTaxLine(Codes, source, item)
        line.InputTaxCode = code
        line.InputLineAmount = amount
        Return line
    End Function

    <Fact>
    Public Sub AddedTaxesAreComputedOnTheAmount()
        Dim line As clTaxLine = NewLine("GP", 100D)
        Assert.Equal(5D, line("GST").ReturnTaxAmount())
        Assert.Equal(7.5D, line("pst").ReturnTaxAmount())
        Assert.Equal(2300, line("GST").LinkedAccount)
        Assert.Equal(100D, line(0).ReturnAmountSubjectToTax())
        Assert.Equal(100D, line.ReturnSubTotal())
        Assert.Equal(12.5D, line.ReturnTotalTax())
        Assert.Equal(112.5D, line.ReturnTotal())
    End Sub

    <Fact>
    Public Sub IncludedTaxesAreTakenOutOfTheAmount()
        Dim line As clTaxLine = NewLine("IN", 112.5D)
        Assert.Equal(5D, line("GST").ReturnTaxAmount())
        Assert.Equal(7.5D, line("PST").ReturnTaxAmount())
        Assert.Equal(100D, line(0).ReturnAmountSubjectToTax())
        Assert.Equal(100D, line.ReturnSubTotal())
        Assert.Equal(112.5D, line.ReturnTotal())
    End Sub

    <Fact>
    Public Sub ExemptionsAndNonTaxableDefinitionsGiveNoTax()
        Dim line As clTaxLine = NewLine("GP", 100D, sourceExempt:="pst")
        Assert.Equal(PL_TaxStatus.Exempt, line("PST").Status)
        Assert.True(line("PST").SourceIsExempt)
        Assert.False(line("PST").ItemIsExempt)
        Assert.Equal(0D, line("PST").ReturnTaxAmount())
        Assert.Equal(105D, line.ReturnTotal())
        ' The exempt PST leaves the total rate, so the included GST comes out of 1.05 alone.
        line = NewLine("IN", 112.5D, itemExempt:="PST")
        Assert.True(line("PST").ItemIsExempt)
        Assert.False(line("PST").Refundable)
        Assert.Equal(5D, line("GST").TotalRate)
        Assert.Equal(5.36D, line.ReturnTotalTax())
        line = NewLine("NT", 100D)
        Assert.Equal(PL_TaxStatus.NonTaxable, line(0).Status)
        Assert.Equal(0D, line.ReturnTotalTax())
    End Sub

    <Fact>
    Public Sub UnknownOrMissingCodesGiveNoTax()
        Dim line As clTaxLine = NewLine("HST", 100D)
        Assert.False(line.LineNotValid)
        Assert.Equal(0, line.Count)
        Assert.Equal(0D, line.ReturnTotalTax())
        Assert.Equal(100D, line.ReturnTotal())
        line = NewLine("", 100D)
        Assert.True(line.LineNotValid)
        Assert.Equal(0D, line.ReturnSubTotal())
        Assert.Equal(0D, line.ReturnTotal())
    End Sub

    <Fact>
    Public Sub TheAmountIsRoundedToEven()
        Assert.Equal(10D, NewLine("GST", 10.005D).ReturnSubTotal())
        Assert.Equal(10.02D, NewLine("GST", 10.015D).ReturnSubTotal())
    End Sub

    <Fact>
    Public Sub AManualTaxReplacesTheComputedOneUntilTheLineIsRebuilt()
        Dim line As clTaxLine = NewLine("GP", 100D)
        line("GST").EnterTaxAmount = 4.994D
        Assert.Equal(4.99D, line("GST").ReturnTaxAmount())
        line("GST").EnterTaxAmount = 0D
        Assert.Equal(12.49D, line.ReturnTotalTax())
        line.InputLineAmount = 100D
        Assert.Equal(5D, line("GST").ReturnTaxAmount())
        line("GST").EnterTaxAmount = 4.99D
        line.InputTaxCode = "GP"
        Assert.Equal(5D, line("GST").ReturnTaxAmount())
        Assert.Throws(Of ArgumentException)(Sub() NewLine("NT", 100D)(0).EnterTaxAmount = 1D)
        Assert.Throws(Of ArgumentException)(Sub() NewLine("GP", 100D, "PST")("PST").EnterTaxAmount = 1D)
    End Sub

    <Fact>
    Public Sub ReversalChangesTheSignsAndASecondOneRestoresThem()
        Dim line As clTaxLine = NewLine("GP", 100D)
        line("PST").EnterTaxAmount = 7.49D
        line.ReverseTax()
        Assert.Equal(-100D, line.ReturnSubTotal())
        Assert.Equal(-5D, line("GST").ReturnTaxAmount())
        Assert.Equal(-7.49D, line("PST").ReturnTaxAmount())
        Assert.Equal(-112.49D, line.ReturnTotal())
        line.ReverseTax()
        Assert.Equal(112.49D, line.ReturnTotal())
    End Sub

    <Fact>
    Public Sub ALineIsSavedAndRestored()
        Dim line As clTaxLine = TaxObjectDeserialize(TaxObjectSerialize(NewLine("GP", 100D, "PST")))
        Assert.Equal("GP", line.ReadTaxCode)
        Assert.Equal(2, line.Count)
        Assert.Equal(PL_TaxStatus.Exempt, line("PST").Status)
        Assert.Equal(105D, line.ReturnTotal())
        line.InputLineAmount = 200D
        Assert.Equal(10D, line.ReturnTotalTax())
        Dim other As New MemoryStream
        Call New BinaryFormatter().Serialize(other, New Hashtable)
        Assert.Throws(Of SerializationException)(Function() TaxObjectDeserialize(other.ToArray()))
    End Sub

End Class
