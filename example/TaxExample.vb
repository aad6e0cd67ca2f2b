' Computes the taxes of one transaction line, as the accounting program does, and prints them.
Imports System.Data.SqlClient
Imports System.Globalization
Imports NorreLio.Palladium.Common.Tax

Module TaxExample

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: TaxExample.exe connection-string Sales|Purchases tax-code amount [exempt-definition ...]")
            Return 1
        End If
        Dim type As PL_TaxType = CType([Enum].Parse(GetType(PL_TaxType), args(1), True), PL_TaxType)
        Dim codes As New clTaxCodes(type, New SqlConnection(args(0)))
        If codes.TaxNotSetup Then
            Console.WriteLine("No tax code is set up for " & type.ToString() & ".")
            Return 1
        End If
        If Not codes.CodeExists(args(2)) Then
            Console.WriteLine("Tax code " & args(2) & " does not exist for " & type.ToString() & ".")
            Return 1
        End If
        Dim sourceExemptions As New clTaxExemptions
        For Each name As String In args.Skip(4)
            sourceExemptions.Add(name)
        Next
        Dim line As New clTaxLine(codes, sourceExemptions)
        line.InputTaxCode = args(2)
        line.InputLineAmount = Decimal.Parse(args(3), CultureInfo.InvariantCulture)
        Console.WriteLine("{0,-12}{1,-12}{2,8}{3,12}{4,10}", "Definition", "Status", "Rate", "Tax", "Account")
        For i As Integer = 0 To line.Count - 1
            Dim detail As clTaxLineDetail = line(i)
            Console.WriteLine("{0,-12}{1,-12}{2,8:0.###}{3,12:0.00}{4,10}", detail.DefinitionName, detail.Status, detail.Rate, detail.ReturnTaxAmount(), detail.LinkedAccount)
        Next
        Console.WriteLine("Subtotal {0:0.00}, tax {1:0.00}, total {2:0.00}", line.ReturnSubTotal(), line.ReturnTotalTax(), line.ReturnTotal())
        Return 0
    End Function

End Module
