Imports System.Data
Imports System.Data.SqlClient
Imports NorreLio.Palladium.Common.Tax
Imports Xunit

Public Class TaxCodesTests

    <Fact>
    Public Sub LoadsTheCodesOfAJournalWithTheirDefinitions()
        Dim codes As clTaxCodes = LoadCodes(PL_TaxType.Sales)
        Assert.False(codes.TaxNotSetup)
        Assert.Equal(4, codes.Count)
        Dim code As clTaxCode = codes(0)
        Assert.Equal("GP", code.Code)
        Assert.Equal("GST 5% and PST 7.5%", code.Description)
        Assert.Equal(2, code.Count)
        Dim pst As clTaxCodeDefinition = code("PST")
        Assert.Equal(PL_TaxStatus.Taxable, pst.Status)
        Assert.Equal(7.5D, pst.Rate)
        Assert.False(pst.Included)
        Assert.False(pst.Refundable)
        Assert.Equal(2400, pst.LinkedAccount)
        Assert.True(codes("IN")(0).Included)
        Assert.Equal(PL_TaxStatus.NonTaxable, codes("NT")(0).Status)
    End Sub

    <Fact>
    Public Sub EachJournalGetsItsOwnCodesAndAccounts()
        Dim sales As clTaxCodes = LoadCodes(PL_TaxType.Sales)
        Dim purchases As clTaxCodes = LoadCodes(PL_TaxType.Purchases)
        Assert.Equal({"GP", "GST", "IN", "NT"}, sales.Cast(Of clTaxCode).Select(Function(c) c.Code))
        Assert.Equal({"GST", "P"}, purchases.Cast(Of clTaxCode).Select(Function(c) c.Code))
        Assert.Equal(2300, sales("GST")(0).LinkedAccount)
        Assert.Equal(2310, purchases("GST")(0).LinkedAccount)
        Assert.True(purchases("P")(0).Refundable)
    End Sub

    <Fact>
    Public Sub NoMatchingCodeMeansTaxNotSetup()
        Dim codes As New clTaxCodes(PL_TaxType.Sales, New SqlConnection(Start(True, "")))
        Assert.True(codes.TaxNotSetup)
        Assert.Equal(0, codes.Count)
    End Sub

    <Fact>
    Public Sub CodesAreFoundIgnoringCase()
        Dim codes As clTaxCodes = LoadCodes(PL_TaxType.Sales)
        Assert.True(codes.CodeExists("gst"))
        Assert.False(codes.CodeExists("P"))
        Assert.Equal("GP", codes("gp").Code)
        Assert.Equal("PST", codes("GP")("pst").DefinitionName)
        Assert.Null(codes("HST"))
        Assert.Null(codes("GP")("HST"))
    End Sub

    <Fact>
    Public Sub AConnectionIsLeftAsItCame()
        Using cn As New SqlConnection(Sample)
            Dim codes As New clTaxCodes(PL_TaxType.Sales, cn)
            Assert.Equal(ConnectionState.Closed, cn.State)
            cn.Open()
            codes = New clTaxCodes(PL_TaxType.Purchases, cn)
            Assert.Equal(ConnectionState.Open, cn.State)
            Assert.Equal(2, codes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FailuresAreRethrownAndTheConnectionClosed()
        Dim cn As New SqlConnection(Sample)
        Assert.Throws(Of ArgumentException)(Function() New clTaxCodes(CType(3, PL_TaxType), cn))
        Assert.Equal(ConnectionState.Closed, cn.State)
        cn = New SqlConnection(Start(False, ""))
        Assert.Throws(Of SqlException)(Function() New clTaxCodes(PL_TaxType.Sales, cn))
        Assert.Equal(ConnectionState.Closed, cn.State)
    End Sub

End Class
