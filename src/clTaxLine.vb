Option Strict On
Option Explicit On

''' <summary>
''' Tax breakdown for one transaction line, with one clTaxLineDetail per definition of the chosen
''' code. Setting InputLineAmount or InputTaxCode rebuilds the details, which discards any manual
''' tax entered on them.
''' </summary>
<Serializable()> _
Public Class clTaxLine
    Inherits CollectionBase

    Private oTaxCodes As clTaxCodes
    Private oSourceExemptions As clTaxExemptions
    Private oItemExemptions As clTaxExemptions

    Private m_decLineAmount As Decimal = 0
    Private m_strTaxCode As String = ""

    ''' <summary>
    ''' The collections are held by reference, so changes made to them later show up on the next
    ''' rebuild. Nothing for ItemExemptions means no item exemption layer.
    ''' </summary>
    Public Sub New(ByRef TaxCodes As clTaxCodes, ByRef SourceExemptions As clTaxExemptions, Optional ByRef ItemExemptions As clTaxExemptions = Nothing)
        oTaxCodes = TaxCodes
        oSourceExemptions = SourceExemptions
        If ItemExemptions Is Nothing = False Then
            oItemExemptions = ItemExemptions
        Else
            oItemExemptions = Nothing
        End If
    End Sub

    Default Public ReadOnly Property DetailLine(ByVal Index As Integer) As clTaxLineDetail
        Get
            Return CType(InnerList(Index), clTaxLineDetail)
        End Get
    End Property

    Default Public ReadOnly Property DetailLine(ByVal TaxCode As String) As clTaxLineDetail
        Get
            For Index As Integer = 0 To InnerList.Count - 1
                Dim ctr As clTaxLineDetail
                ctr = CType(InnerList(Index), clTaxLineDetail)
                If StrComp(TaxCode, ctr.DefinitionName, CompareMethod.Text) = 0 Then
                    Return ctr
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rounded to 2 decimals with banker's rounding, so 10.005 becomes 10.00 and 10.015 becomes
    ''' 10.02.
    ''' </summary>
    Public WriteOnly Property InputLineAmount() As Decimal
        Set(ByVal value As Decimal)
            'one and only access point to insert data
            m_decLineAmount = Math.Round(value, 2)
            SetupObject()
        End Set
    End Property

    Public WriteOnly Property InputTaxCode() As String
        Set(ByVal value As String)
            'one and only access point to insert data
            m_strTaxCode = value
            SetupObject()
        End Set
    End Property

    Public ReadOnly Property ReadTaxCode() As String
        Get
            Return m_strTaxCode
        End Get
    End Property

    ''' <summary>
    ''' A line without a tax code returns 0 from every total and ignores ReverseTax.
    ''' </summary>
    Public ReadOnly Property LineNotValid() As Boolean
        Get
            If Len(m_strTaxCode) = 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Negates the line amount and every detail, so calling it twice restores the original signs.
    ''' </summary>
    Public Sub ReverseTax()
        If LineNotValid Then Exit Sub
        m_decLineAmount = Math.Round(m_decLineAmount * -1, 2)
        For intIndex As Integer = 0 To InnerList.Count - 1
            Dim tld As clTaxLineDetail
            tld = CType(InnerList(intIndex), clTaxLineDetail)
            tld.ReverseTax()
        Next
    End Sub

    Private Sub SetupObject()
        'This function parses the object for calculations.
        'Inputs are the oSourceExemptions and oItemExemptions, m_decLineAmount, m_strTaxCode and the tax code only
        'Outputs are tax definitions / entries
        'Logic in the background:
        '1. Exemptions are reviewed in layers: 
        '   Source Exemption is Layer 1
        '   Item Exemption (if any) is layer 2
        '2. Line amounts are reviewed for include - refundable condition
        '   i.e. Tax order: Ex. Tax 1 (non inclusive) will be first calculated on amount array, then Tax 2
        '   based on the tax code will be calculated on inclusive basis. This is to cover for PST / GST definition requirements.

        InnerList.Clear()
        ' InnerList.Clear() above has already emptied the details, so an invalid line ends with
        ' none.
        If LineNotValid Then Exit Sub

        Try
            Dim ctrTaxCode As clTaxCode
            ' An unknown code gives Nothing, which makes the loop throw. The Catch then leaves the
            ' line with no details and zero tax.
            ctrTaxCode = oTaxCodes.Code(m_strTaxCode)

            For i As Integer = 0 To ctrTaxCode.Count - 1
                Dim newItem As New clTaxLineDetail
                newItem.DefinitionName = ctrTaxCode.Definition(i).DefinitionName
                newItem.Status = ctrTaxCode.Definition(i).Status
                newItem.Refundable = ctrTaxCode.Definition(i).Refundable
                ' Source exemptions are checked first, then item exemptions. Either one marks the
                ' detail Exempt, and both flags can be True together.
                If oSourceExemptions.IsExempt(newItem.DefinitionName) Then
                    'If this line item has Exemption, modify information.
                    newItem.Status = modTxFunctions.PL_TaxStatus.Exempt
                    newItem.Refundable = False
                    newItem.SourceIsExempt = True
                Else
                    newItem.SourceIsExempt = False
                End If
                If oItemExemptions Is Nothing = False Then
                    'If oItemExemptions is not nothing, check if line is exempt.
                    If oItemExemptions.IsExempt(newItem.DefinitionName) Then
                        'If this line item has Exemption, modify information.
                        newItem.Status = modTxFunctions.PL_TaxStatus.Exempt
                        newItem.Refundable = False
                        newItem.ItemIsExempt = True
                    Else
                        newItem.ItemIsExempt = False
                    End If
                Else
                    newItem.ItemIsExempt = False
                End If
                newItem.Rate = ctrTaxCode.Definition(i).Rate
                newItem.Included = ctrTaxCode.Definition(i).Included
                newItem.LinkedAccount = ctrTaxCode.Definition(i).LinkedAccount
                newItem.AmountFromForm = m_decLineAmount
                InnerList.Add(newItem)
            Next

            'Get total rate
            Dim decTotalRate As Decimal
            ' This must run after every detail is added, because each included tax divides by the
            ' sum of all taxable rates. For example, rates of 5 and 7.5 give 12.5, and exempt
            ' definitions add nothing.
            decTotalRate = ReturnTotalRate()
            'Insert rate in every tax code line
            For intIndex As Integer = 0 To InnerList.Count - 1
                Dim ld As clTaxLineDetail
                ld = CType(InnerList(intIndex), clTaxLineDetail)
                ld.TotalRate = decTotalRate
            Next
        Catch ex As Exception
            'Error, so clear array and export 0 results.
            InnerList.Clear()
        End Try
    End Sub

    Private Function ReturnTotalRate() As Decimal
        If LineNotValid Then Return 0
        Dim decRateSum As Decimal = 0
        For intIndex As Integer = 0 To InnerList.Count - 1
            Dim ld As clTaxLineDetail
            ld = CType(InnerList(intIndex), clTaxLineDetail)
            If ld.Status = modTxFunctions.PL_TaxStatus.Taxable Then
                decRateSum += ld.Rate
            End If
        Next
        Return decRateSum
    End Function

    ''' <summary>
    ''' Example: 112.50 with 5% and 7.5% both included gives 112.50 / 1.125 = 100.00, taxes of 5.00
    ''' and 7.50, and a subtotal of 100.00.
    ''' </summary>
    Public Function ReturnSubTotal() As Decimal
        'Returns a subtotal based on line amount minus inclusive taxes
        If LineNotValid Then Return 0
        Dim decSubTotal As Decimal = m_decLineAmount
        For intIndex As Integer = 0 To InnerList.Count - 1
            Dim ld As clTaxLineDetail
            ld = CType(InnerList(intIndex), clTaxLineDetail)
            If ld.Included Then
                decSubTotal -= ld.ReturnTaxAmount
            End If
        Next
        Return decSubTotal
    End Function

    Public Function ReturnTotalTax() As Decimal
        If LineNotValid Then Return 0
        Dim decTotalTax As Decimal = 0
        For intIndex As Integer = 0 To InnerList.Count - 1
            Dim ld As clTaxLineDetail
            ld = CType(InnerList(intIndex), clTaxLineDetail)
            decTotalTax += ld.ReturnTaxAmount
        Next
        Return decTotalTax
    End Function

    ''' <summary>
    ''' With included taxes this comes back to the entered amount, give or take per-tax rounding.
    ''' With added taxes it is the amount plus tax.
    ''' </summary>
    Public Function ReturnTotal() As Decimal
        If LineNotValid Then Return 0
        Return ReturnSubTotal() + ReturnTotalTax()
    End Function

End Class

''' <summary>
''' Tax for one definition on one line. Rate and TotalRate are percentages.
''' </summary>
<Serializable()> _
Public Class clTaxLineDetail
    Public DefinitionName As String     'Can be anything (GST, PST, Municipal, Emplacement...)
    Public Status As modTxFunctions.PL_TaxStatus
    Public Rate As Decimal
    Public TotalRate As Decimal 'All rates included.
    Public Included As Boolean          'Is tax included
    Public Refundable As Boolean
    Public LinkedAccount As Integer
    Public AmountFromForm As Decimal
    Private m_blnManualTax As Boolean = False
    Private m_decManualTaxAmount As Decimal = 0
    Public SourceIsExempt As Boolean
    Public ItemIsExempt As Boolean

    ''' <summary>
    ''' A manual amount is negated only on taxable details, and EnterTaxAmount never sets one on any
    ''' other status.
    ''' </summary>
    Public Sub ReverseTax()
        AmountFromForm = AmountFromForm * -1 'Keep amount from form in line with other accounts.
        If Status = modTxFunctions.PL_TaxStatus.Taxable Then
            m_decManualTaxAmount = m_decManualTaxAmount * -1 'No check for NULL because function only called in reverse with Non zero amounts
        End If
    End Sub

    ''' <summary>
    ''' Zero is ignored, so an earlier manual amount stays in place. A nonzero amount on a detail
    ''' that is not taxable throws.
    ''' </summary>
    Public WriteOnly Property EnterTaxAmount() As Decimal
        Set(ByVal value As Decimal)
            If Status <> modTxFunctions.PL_TaxStatus.Taxable And Not value = 0 Then
                Throw New ArgumentException("Manual Tax Entry can't be performed on Exempt / No Tax Item.")
            End If
            If value = 0 Then Exit Property
            m_decManualTaxAmount = Math.Round(value, 2)
            m_blnManualTax = True
        End Set
    End Property

    ''' <summary>
    ''' A manual amount always takes precedence over the calculated tax.
    ''' </summary>
    Public Function ReturnTaxAmount() As Decimal
        If m_blnManualTax Then
            'The manual amount has been set, already rounded
            Return m_decManualTaxAmount
        End If
        'Calculate the amount here
        Dim decLineRate As Decimal
        If Status = modTxFunctions.PL_TaxStatus.Taxable Then
            decLineRate = Me.Rate * 0.01D
            Dim decTotalRate As Decimal
            decTotalRate = Me.TotalRate * 0.01D

            ' The base is rounded before the rate is applied, so every included tax on the line
            ' uses the same base. For example, 112.50 at a total of 12.5% gives a base of 100.00,
            ' and 5% of that is 5.00.
            If Me.Included Then
                Dim decSubTotal As Decimal
                decSubTotal = (Me.AmountFromForm / (decTotalRate + 1))
                decSubTotal = Math.Round(decSubTotal, 2)
                Dim decAmount As Decimal
                decAmount = decSubTotal * decLineRate
                decAmount = Math.Round(decAmount, 2)
                Return decAmount
            Else
                ' The rate applies straight to the amount, so 100.00 at 7.5% gives 7.50.
                Dim decAmount As Decimal
                decAmount = Me.AmountFromForm * decLineRate
                decAmount = Math.Round(decAmount, 2)
                Return decAmount
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Uses the same rounded base as the included tax calculation, whatever the status.
    ''' </summary>
    Public Function ReturnAmountSubjectToTax() As Decimal
        If Included Then
            Dim decTotalRate As Decimal
            decTotalRate = Me.TotalRate * 0.01D
            ReturnAmountSubjectToTax = Me.AmountFromForm / (decTotalRate + 1)
            ReturnAmountSubjectToTax = Math.Round(ReturnAmountSubjectToTax, 2)
        Else
            ReturnAmountSubjectToTax = Me.AmountFromForm
        End If
    End Function

End Class
