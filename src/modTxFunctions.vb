Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization

Public Module modTxFunctions

    Public Enum PL_TaxModule
        Purchases = 1
        Sales = 2
        Payments = 3
        DirectPayments = 4
        Receipts = 5
        General = 6
        BankRecon = 7
    End Enum

    Public Enum PL_TaxType
        Sales = 1
        Purchases = 2
    End Enum

    ''' <summary>
    ''' Only Taxable counts toward the total rate and the tax amounts.
    ''' </summary>
    Public Enum PL_TaxStatus
        Taxable = 0
        NonTaxable = 1
        Exempt = 2
    End Enum

    Public Enum PL_TaxCodeJournalAllowedIn
        AllJournals = 0
        SalesJournals = 1
        PurchasesJournals = 2
    End Enum

    ''' <summary>
    ''' Packs the whole object graph, including the referenced tax codes and exemptions. Every type
    ''' in that graph must be marked Serializable.
    ''' </summary>
    Public Function TaxObjectSerialize(ByVal Obj As clTaxLine) As Byte()
        'serialize function
        'Write out the complete array into an array of bytes.

        Dim ms As New MemoryStream 'Allocate a memory stream to serialize the object to
        Dim bf As BinaryFormatter 'Create the serializer

        'If the object is going to be serialized, then it must have the <Serializable()> attribute
        'and it cannot be inherited from System.ContextBoundObject.
        bf = New BinaryFormatter
        bf.Serialize(ms, Obj)
        ms.Seek(0, SeekOrigin.Begin)

        Return ms.ToArray
    End Function

    Public Function TaxObjectDeserialize(ByVal Bytes As Byte()) As clTaxLine
        'Deserialize function
        'Read back in an edited version of our tax object

        Dim ms As New MemoryStream 'Allocate a memory stream to contain the serialized output
        ms.Write(Bytes, 0, Bytes.Length) 'From file, or wherever you written it to
        ms.Seek(0, SeekOrigin.Begin) 'reset the stream to the beginning
        Dim bf As New BinaryFormatter ''Create the deserializer to convert a byte[] to the appropriate vb.Net object type
        ' Only types from this assembly and ArrayList, which CollectionBase uses for its inner
        ' list, can be created. Any other type throws SerializationException.
        bf.Binder = New TaxLineBinder() 'Only the tax object types may be read back
        Dim objDeserialized As Object = bf.Deserialize(ms) 'Deserialize

        ' Throws InvalidCastException if the root object is another allowed type rather than a
        ' clTaxLine.
        Return CType(objDeserialized, clTaxLine)
    End Function

    Private NotInheritable Class TaxLineBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Types in this assembly are resolved by name, and a name not found there also throws.
        ''' ArrayList is accepted whatever assembly name comes with it.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim ownAssembly As [Assembly] = GetType(clTaxLine).Assembly
            If New AssemblyName(assemblyName).Name = ownAssembly.GetName().Name Then
                Dim t As Type = ownAssembly.GetType(typeName, False)
                If t IsNot Nothing Then Return t
            ElseIf typeName = GetType(ArrayList).FullName Then
                Return GetType(ArrayList)
            End If
            Throw New SerializationException("Type not allowed in tax data: " & typeName)
        End Function
    End Class
End Module
