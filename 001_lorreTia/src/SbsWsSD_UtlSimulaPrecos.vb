' Contracts for a price simulation: the input gives a customer code, a discount as text, a
' quantity, a price without VAT and a VAT rate; the output, extending SbsResult, returns unit and
' total values with and without VAT.
Imports System.Runtime.Serialization


<DataContract()> Public Class SbsUtlSimulaPrecosInput
    <DataMember()> Public Property CodCliente As String
    <DataMember()> Public Property Desconto As String
    <DataMember()> Public Property Quantidade As Double
    <DataMember()> Public Property PvpSemIVA As Double
    <DataMember()> Public Property TxIVA As Double
End Class

<DataContract()> Public Class SbsUtlSimulaPrecosOutput
    Inherits SbsResult
    <DataMember()> Public Property ValTotalSemIVA As Double
    <DataMember()> Public Property PrcUnitSemIVA As Double
    <DataMember()> Public Property PrcUnitComIVA As Double
    <DataMember()> Public Property ValTotalComIVA As Double
End Class
