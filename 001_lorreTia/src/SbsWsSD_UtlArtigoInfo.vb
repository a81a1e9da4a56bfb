' Contracts for an article lookup by code and VAT regime; the output, extending SbsResult, returns
' one SbsUtlArtigoInfo of stock, prices, grouping and VAT rate.
Imports System.Runtime.Serialization


<DataContract()> Public Class SbsUtlArtigoInfoInput
    <DataMember()> Public Property CodigoArtigo As String
    <DataMember()> Public Property RegimeIVA As String
End Class

<DataContract()> Public Class SbsUtlArtigoInfoOutput
    Inherits SbsResult
    ''' <summary>
    ''' Created by the initializer only for objects built in code; a deserialized reply without this
    ''' element leaves Artigo as Nothing.
    ''' </summary>
    <DataMember()> Public Property Artigo As New SbsUtlArtigoInfo
End Class

<DataContract()> Public Class SbsUtlArtigoInfo
    <DataMember()> Public Property StockDisponivel As Double
    <DataMember()> Public Property PVPSemIVA As Double
    <DataMember()> Public Property PVPComIVA As Double
    <DataMember()> Public Property UltimoPrcCompra As Double
    <DataMember()> Public Property Grupo As String
    <DataMember()> Public Property Familia As String
    <DataMember()> Public Property SubFamilia As String
    <DataMember()> Public Property TaxaIVA As Double
End Class
