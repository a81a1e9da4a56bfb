' Represents one line of a commercial document as a serializable contract: the article, quantity,
' prices, discount and tax values, totals, warehouse, a status and a reference to a line of
' another document. Each property stores and returns one field. No total, discount or tax is
' computed here, so each value is simply what was last assigned. The Range and StringLength
' attributes act only when data annotation validation runs.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations


<DataContract()>
Public Class SbsDocumentoComercialLin
    Inherits SbsResult

    Private m_ArtigoID As String
    Private m_ArtigoDescricao As String
    Private m_Quantidade As Double
    Private m_PrecoUnitario As Double
    Private m_PrecoUnitarioComDesconto As Double
    Private m_TxDesconto As Double
    Private m_VlDesconto As Double
    Private m_CpDesconto As String
    Private m_TaxaIva As Double
    Private m_ValorIva As Double
    Private m_TipoLinha As Integer
    Private m_TotalComDesconto As Double
    Private m_TotalSemDesconto As Double
    Private m_Total As Double
    Private m_Linha As Integer
    Private m_Armazem As String
    Private m_LineStatus As enumLineStatus
    Private m_ORANO As Integer
    Private m_ORDOC As String
    Private m_ORSERIE As String
    Private m_ORNUM As Integer
    Private m_ORLIN As Integer

    <DataMember(), StringLength(20)>
    Public Property Artigo As String
        Set(value As String)
            m_ArtigoID = value
        End Set
        Get
            Return m_ArtigoID
        End Get
    End Property

    <DataMember(), StringLength(1000)>
    Public Property ArtigoDescricao As String
        Set(value As String)
            m_ArtigoDescricao = value
        End Set
        Get
            Return m_ArtigoDescricao
        End Get
    End Property

    ''' <summary>
    ''' Range(0, 9999999) is inclusive: during validation, -1 fails, 0 and 9999999 pass, and
    ''' 10000000 fails, while the setter itself stores any Double.
    ''' </summary>
    <DataMember(), Range(0, 9999999)>
    Public Property Quantidade As Double
        Set(value As Double)
            m_Quantidade = value
        End Set
        Get
            Return m_Quantidade
        End Get
    End Property

    <DataMember(), Range(0, 9999999)>
    Public Property PrecoUnitario As Double
        Set(value As Double)
            m_PrecoUnitario = value
        End Set
        Get
            Return m_PrecoUnitario
        End Get
    End Property

    ''' <summary>
    ''' Not derived from PrecoUnitario and TaxaDesconto; with PrecoUnitario 10 and TaxaDesconto 20,
    ''' this still reads 0 until it is set. It has no Range, so negative values pass validation.
    ''' </summary>
    <DataMember()>
    Public Property PrecoUnitarioComDesconto As Double
        Set(value As Double)
            m_PrecoUnitarioComDesconto = value
        End Set
        Get
            Return m_PrecoUnitarioComDesconto
        End Get
    End Property

    <DataMember()>
    Public Property TaxaDesconto As Double
        Set(value As Double)
            m_TxDesconto = value
        End Set
        Get
            Return m_TxDesconto
        End Get
    End Property

    <DataMember()>
    Public Property ValorDesconto As Double
        Set(value As Double)
            m_VlDesconto = value
        End Set
        Get
            Return m_VlDesconto
        End Get
    End Property

    ''' <summary>
    ''' A free string kept beside the numeric TaxaDesconto and ValorDesconto; nothing parses it or
    ''' checks it against them.
    ''' </summary>
    <DataMember()>
    Public Property ComposicaoDesconto As String
        Set(value As String)
            m_CpDesconto = value
        End Set
        Get
            Return m_CpDesconto
        End Get
    End Property

    ''' <summary>
    ''' ValorIva is not computed from TaxaIva and the totals; both hold what was last assigned.
    ''' </summary>
    <DataMember()>
    Public Property TaxaIva As Double
        Set(value As Double)
            m_TaxaIva = value
        End Set
        Get
            Return m_TaxaIva
        End Get
    End Property

    <DataMember()>
    Public Property ValorIva As Double
        Set(value As Double)
            m_ValorIva = value
        End Set
        Get
            Return m_ValorIva
        End Get
    End Property

    <DataMember()>
    Public Property TipoLinha As Integer
        Set(value As Integer)
            m_TipoLinha = value
        End Set
        Get
            Return m_TipoLinha
        End Get
    End Property

    ''' <summary>
    ''' Uses the same inclusive 0 to 9999999 validation range as Quantidade, so a negative total
    ''' fails validation even though the setter accepts it.
    ''' </summary>
    <DataMember(), Range(0, 9999999)>
    Public Property TotalComDesconto As Double
        Set(value As Double)
            m_TotalComDesconto = value
        End Set
        Get
            Return m_TotalComDesconto
        End Get
    End Property

    <DataMember(), Range(0, 9999999)>
    Public Property TotalSemDesconto As Double
        Set(value As Double)
            m_TotalSemDesconto = value
        End Set
        Get
            Return m_TotalSemDesconto
        End Get
    End Property

    ''' <summary>
    ''' A plain Integer; nothing keeps line numbers unique or sequential within a document's
    ''' DocLines list.
    ''' </summary>
    <DataMember()>
    Public Property Linha As Integer
        Set(value As Integer)
            m_Linha = value
        End Set
        Get
            Return m_Linha
        End Get
    End Property

    <DataMember()>
    Public Property Armazem As String
        Set(value As String)
            m_Armazem = value
        End Set
        Get
            Return m_Armazem
        End Get
    End Property

    ''' <summary>
    ''' A new line reads Nova, the enum's 0 member, until this is set.
    ''' </summary>
    <DataMember()>
    Public Property Status As enumLineStatus
        Set(value As enumLineStatus)
            m_LineStatus = value
        End Set
        Get
            Return m_LineStatus
        End Get
    End Property

    ''' <summary>
    ''' The five DocOriginal properties together identify a source line by type, series, year,
    ''' number and line. All default to 0 or Nothing, and nothing here checks that the referenced
    ''' document exists.
    ''' </summary>
    <DataMember()>
    Public Property DocOriginalLinha As Integer
        Set(value As Integer)
            m_ORLIN = value
        End Set
        Get
            Return m_ORLIN
        End Get
    End Property

    <DataMember()>
    Public Property DocOriginalAno As Integer
        Set(value As Integer)
            m_ORANO = value
        End Set
        Get
            Return m_ORANO
        End Get
    End Property

    <DataMember()>
    Public Property DocOriginalSerie As String
        Set(value As String)
            m_ORSERIE = value
        End Set
        Get
            Return m_ORSERIE
        End Get
    End Property

    <DataMember()>
    Public Property DocOriginalNumero As Integer
        Set(value As Integer)
            m_ORNUM = value
        End Set
        Get
            Return m_ORNUM
        End Get
    End Property

    <DataMember()>
    Public Property DocOriginalTipo As String
        Set(value As String)
            m_ORDOC = value
        End Set
        Get
            Return m_ORDOC
        End Get
    End Property

    ''' <summary>
    ''' The members take implicit values 0 to 3 in declaration order. DataContractSerializer writes
    ''' enum values by member name, so renaming a member changes the wire format, while inserting
    ''' one shifts the numbers but not the names.
    ''' </summary>
    Public Enum enumLineStatus
        Nova
        Removida
        Outro
        Gravada
    End Enum

End Class
