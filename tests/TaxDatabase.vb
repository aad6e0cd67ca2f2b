Imports System.Data.SqlClient
Imports System.IO
Imports NorreLio.Palladium.Common.Tax

''' <summary>
''' Databases served by the SQL Server stand-in, each on a free loopback port.
''' </summary>
Public Module TaxDatabase

    ''' <summary>
    ''' Sales: GP, GST, IN, NT; Purchases: GST, P.
    ''' </summary>
    Public ReadOnly Sample As String = Start(True,
        "INSERT INTO tblTaxDef VALUES ('GST', 2310, 2300), ('PST', 2410, 2400);" &
        "INSERT INTO tblTaxCodes VALUES ('GST', 'GST 5%', 0), ('GP', 'GST 5% and PST 7.5%', 1), ('IN', 'GST and PST included', 1), ('NT', 'Not taxable', 1), ('P', 'GST 5% refundable', 2);" &
        "INSERT INTO tblTaxCodeExt VALUES ('GST', 'GST', 0, 5, 0, 0), ('GP', 'GST', 0, 5, 0, 0), ('GP', 'PST', 0, 7.5, 0, 0), ('IN', 'GST', 0, 5, 1, 0), ('IN', 'PST', 0, 7.5, 1, 1), ('NT', 'GST', 1, 5, 0, 0), ('P', 'GST', 0, 5, 0, 1);")

    ''' <summary>
    ''' Starts a stand-in on a new database, with the tax tables when asked, runs the SQL on it
    ''' through SqlClient and returns its connection string.
    ''' </summary>
    Public Function Start(ByVal withTables As Boolean, ByVal sql As String) As String
        Dim port As Integer = SqlServerStandIn.Start(0, Path.GetTempFileName(), If(withTables, {"TaxTables.sql"}, {}))
        Dim connectionString As String = "Data Source=127.0.0.1," & port & ";User ID=tests;Password=tests"
        If sql <> "" Then
            Using cn As New SqlConnection(connectionString), cmd As New SqlCommand(sql, cn)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return connectionString
    End Function

    Public Function LoadCodes(ByVal type As PL_TaxType) As clTaxCodes
        Return New clTaxCodes(type, New SqlConnection(Sample))
    End Function

End Module
