' Holds the names of tax definitions that are exempt for one source or item; a tax line marks any
' matching definition Exempt and non-refundable. Entries can be added as objects or as bare names,
' and every name check is a case-insensitive linear scan.
Option Strict On
Option Explicit On

<Serializable()> _
Public Class clTaxExemptions
    Inherits CollectionBase

    Public Function Add(ByVal DefObject As clTaxExemption) As clTaxExemption
        InnerList.Add(DefObject)
        Return DefObject
    End Function

    ''' <summary>
    ''' Wraps the name in a new exemption without a duplicate check. Adding "PST" twice gives two
    ''' entries, which IsExempt still treats as one match.
    ''' </summary>
    Public Function Add(ByVal Exemption As String) As clTaxExemption
        Dim newExemption As New clTaxExemption
        newExemption.TaxDefName = Exemption
        InnerList.Add(newExemption)
        Return newExemption
    End Function

    Default Public ReadOnly Property Exemption(ByVal Index As Integer) As clTaxExemption
        Get
            Return CType(InnerList(Index), clTaxExemption)
        End Get
    End Property

    Default Public ReadOnly Property Exemption(ByVal TaxDef As String) As clTaxExemption
        Get
            For i As Integer = 0 To InnerList.Count - 1
                Dim ctr As clTaxExemption
                ctr = CType(InnerList(i), clTaxExemption)
                If StrComp(TaxDef, ctr.TaxDefName, CompareMethod.Text) = 0 Then
                    Return ctr
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns True at the first case-insensitive match and False on an empty list.
    ''' </summary>
    Public Function IsExempt(ByVal TaxDefinition As String) As Boolean
        For i As Integer = 0 To InnerList.Count - 1
            Dim ctr As clTaxExemption
            ctr = CType(InnerList(i), clTaxExemption)
            If StrComp(TaxDefinition, ctr.TaxDefName, CompareMethod.Text) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

<Serializable()> _
Public Class clTaxExemption

    Public TaxDefName As String     'Tax Definition that is Exempt (GST, PST, Municipal, Emplacement...)

End Class
