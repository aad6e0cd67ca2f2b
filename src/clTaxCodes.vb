' Loads the tax codes usable in a sales or purchase journal into a three-level in-memory tree. The
' outer collection holds one entry per code, each code holds its definitions, and each definition
' carries its rate, status, inclusion and refund flags plus the ledger account for the journal
' type. The constructor runs one query for the codes, then one query per code for its definitions,
' reusing the caller's connection. String lookups compare case-insensitively and return the first
' match or Nothing.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient

<Serializable()> _
Public Class clTaxCodes
    Inherits CollectionBase

    ''' <summary>
    ''' True when no code matches the journal; the constructor then returns after the first query
    ''' and leaves the collection empty.
    ''' </summary>
    Private m_TaxNotSetup As Boolean

    Public Sub New(ByVal TransactionType As modTxFunctions.PL_TaxType, ByRef cn As SqlConnection)
        ' Remembers whether the caller passed an open connection, so the Finally block closes it
        ' only when this constructor opened it.
        Dim blnOpen As Boolean
        If cn.State = ConnectionState.Open Then
            blnOpen = True
        Else
            blnOpen = False
        End If

        Try
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            End If
            Dim cmd As SqlCommand
            Dim cmd1 As SqlCommand

            ' A code whose intAllowedJournals is 0 is allowed in every journal; any other code
            ' only where the value equals TransactionType (Sales 1, Purchases 2). Sorting by code
            ' fixes the index order of the collection.
            cmd = New SqlCommand("SELECT strTaxCode,strDescription FROM tblTaxCodes WHERE ((tblTaxCodes.intAllowedJournals = @SQJournal) OR (tblTaxCodes.intAllowedJournals = 0)) ORDER BY strTaxCode", cn)
            cmd.Parameters.AddWithValue("@SQJournal", TransactionType)
            Using dr As SqlDataReader = cmd.ExecuteReader
                If dr.HasRows = False Then
                    m_TaxNotSetup = True
                Else
                    m_TaxNotSetup = False
                    While dr.Read = True
                        Dim newTaxCode As New clTaxCode
                        newTaxCode.Code = CStr(dr.Item(0))      'strTaxCode
                        newTaxCode.Description = CStr(dr.Item(1)) 'strDescription
                        InnerList.Add(newTaxCode)
                    End While
                End If
                dr.Close()
            End Using
            ' Nothing was loaded, so the per-code definition queries are skipped.
            If m_TaxNotSetup Then Exit Sub

            ' The first reader is already closed here, which lets each per-code query open its own
            ' reader on the same connection.
            For Index As Integer = 0 To InnerList.Count - 1
                Dim ctr As clTaxCode
                ctr = CType(InnerList(Index), clTaxCode)
                ' Because of the inner join, a definition whose tax name has no tblTaxDef row is
                ' not loaded. A code with no matching rows stays in the list with zero
                ' definitions.
                cmd1 = New SqlCommand("SELECT tblTaxCodeExt.strTaxName, tblTaxCodeExt.intStatus, tblTaxCodeExt.decRate, tblTaxCodeExt.bitIncluded, tblTaxCodeExt.bitRefundable, tblTaxDef.intPurchAcct, tblTaxDef.intSalesAcct FROM tblTaxCodeExt INNER JOIN tblTaxDef ON tblTaxCodeExt.strTaxName = tblTaxDef.strTaxName WHERE (tblTaxCodeExt.strTaxCode = @SQTaxCode)", cn)
                cmd1.Parameters.AddWithValue("@SQTaxCode", ctr.Code)
                Using dr1 As SqlDataReader = cmd1.ExecuteReader
                    While dr1.Read
                        Dim newTaxCodeDefinition As New clTaxCodeDefinition
                        newTaxCodeDefinition.DefinitionName = CStr(dr1.Item(0))
                        newTaxCodeDefinition.Status = CType(dr1.Item(1), modTxFunctions.PL_TaxStatus)
                        newTaxCodeDefinition.Rate = CDec(dr1.Item(2))
                        newTaxCodeDefinition.Included = CBool(dr1.Item(3))
                        newTaxCodeDefinition.Refundable = CBool(dr1.Item(4))
                        ' The linked account follows the journal type: Purchases takes
                        ' intPurchAcct and Sales takes intSalesAcct. Any other type throws, but
                        ' only once a definition row is read.
                        If TransactionType = modTxFunctions.PL_TaxType.Purchases Then
                            newTaxCodeDefinition.LinkedAccount = CInt(dr1.Item(5))      'intPurchAcct
                        ElseIf TransactionType = modTxFunctions.PL_TaxType.Sales Then
                            newTaxCodeDefinition.LinkedAccount = CInt(dr1.Item(6))      'intSalesAcct
                        Else
                            Throw New ArgumentException("Taxes transaction type not valid.")
                        End If
                        ctr.Add(newTaxCodeDefinition)
                    End While
                End Using
            Next
            Exit Sub

        Catch ex As Exception
            Throw ex
        Finally
            ' Close errors are swallowed so they don't replace the exception already being thrown
            ' or fail a completed load.
            If blnOpen = False Then
                Try
                    If cn.State <> ConnectionState.Closed Then
                        cn.Close()
                    End If
                Catch
                    'do nothing, just close errors
                End Try
            End If
        End Try

        'Note: All Global Tax Codes / Definitions functions, variables and enumerations have to be expressed in this specific namespace.
        'This is because of the following reasons:
        '1. To keep the standard ".Common" format for SQL Servers common database.
        '2. All Common libraries are imported in client projects, and because some Enumerations / functions have  the same constants names,
        'conflicts are prone to show up in code, hence the importance of having a unique namespace for Tax code.

    End Sub

    Public ReadOnly Property TaxNotSetup() As Boolean
        Get
            Return m_TaxNotSetup
        End Get
    End Property

    ''' <summary>
    ''' Linear, case-insensitive search, so "gst" matches a stored "GST".
    ''' </summary>
    Public Function CodeExists(ByVal Code As String) As Boolean
        For i As Integer = 0 To InnerList.Count - 1
            Dim ctr As clTaxCode
            ctr = CType(InnerList(i), clTaxCode)
            If StrComp(Code, ctr.Code, CompareMethod.Text) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Default Public ReadOnly Property Code(ByVal Index As Integer) As clTaxCode
        Get
            Return CType(InnerList(Index), clTaxCode)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown code; callers that index into the result must check for it
    ''' first.
    ''' </summary>
    Default Public ReadOnly Property Code(ByVal TaxCode As String) As clTaxCode
        Get
            For i As Integer = 0 To InnerList.Count - 1
                Dim ctr As clTaxCode
                ctr = CType(InnerList(i), clTaxCode)
                If StrComp(TaxCode, ctr.Code, CompareMethod.Text) = 0 Then
                    Return ctr
                End If
            Next
            Return Nothing
        End Get
    End Property

End Class

''' <summary>
''' One tax code with its definitions, kept in the order they were added.
''' </summary>
<Serializable()> _
Public Class clTaxCode
    Inherits CollectionBase

    Public Code As String
    Public Description As String

    Public Function Add(ByVal DefObject As clTaxCodeDefinition) As clTaxCodeDefinition
        InnerList.Add(DefObject)
        Return DefObject
    End Function

    Default Public ReadOnly Property Definition(ByVal Index As Integer) As clTaxCodeDefinition
        Get
            Return CType(InnerList(Index), clTaxCodeDefinition)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first definition whose name matches case-insensitively, or Nothing.
    ''' </summary>
    Default Public ReadOnly Property Definition(ByVal DefName As String) As clTaxCodeDefinition
        Get
            For i As Integer = 0 To InnerList.Count - 1
                Dim ctr As clTaxCodeDefinition
                ctr = CType(InnerList(i), clTaxCodeDefinition)
                If StrComp(DefName, ctr.DefinitionName, CompareMethod.Text) = 0 Then
                    Return ctr
                End If
            Next
            Return Nothing
        End Get
    End Property
End Class

''' <summary>
''' Plain data for one tax inside a code. The tax line calculations read Rate as a percentage, so 5
''' means 5%.
''' </summary>
<Serializable()> _
Public Class clTaxCodeDefinition

    Public DefinitionName As String     'Can be anything (GST, PST, Municipal, Emplacement...)
    Public Status As modTxFunctions.PL_TaxStatus
    Public Rate As Decimal
    Public Included As Boolean          'Is tax included
    Public Refundable As Boolean
    Public LinkedAccount As Integer

End Class
