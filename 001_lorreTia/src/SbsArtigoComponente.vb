' Describes one component entry of a composed article as a plain data contract in which each
' property reads or writes one private field, with no validation or calculation.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsArtigoComponente
    Inherits SbsResult

    Private _ARTIGO As String
    Private _OPERACAO As String
    Private _FACTOR As String
    Private _QUANTIDA As Double
    Private _TIMPUTAC As Integer
    Private _CUSTOTEO As Double
    Private _SEQ As Integer
    Private _STKDISP As Double
    ''' <summary>
    ''' Composto is stored in _ARTIGO and Componente in _FACTOR; serialization uses the property
    ''' names, so the field names have no effect on the wire format.
    ''' </summary>
    <DataMember()>
    Public Property Composto As String
        Set(value As String)
            _ARTIGO = value
        End Set
        Get
            Return _ARTIGO
        End Get
    End Property
    <DataMember()>
    Public Property Operacao As String
        Set(value As String)
            _OPERACAO = value
        End Set
        Get
            Return _OPERACAO
        End Get
    End Property
    <DataMember()>
    Public Property Componente As String
        Set(value As String)
            _FACTOR = value
        End Set
        Get
            Return _FACTOR
        End Get
    End Property
    ''' <summary>
    ''' Quantidade, CustoTeorico and StockDisponivel are Doubles here and accept any value,
    ''' including negatives, whereas SbsArtigo keeps its stock as a Decimal.
    ''' </summary>
    <DataMember()>
    Public Property Quantidade As Double
        Set(value As Double)
            _QUANTIDA = value
        End Set
        Get
            Return _QUANTIDA
        End Get
    End Property
    <DataMember()>
    Public Property TipoInputacao As Integer
        Set(value As Integer)
            _TIMPUTAC = value
        End Set
        Get
            Return _TIMPUTAC
        End Get
    End Property
    <DataMember()>
    Public Property CustoTeorico As Double
        Set(value As Double)
            _CUSTOTEO = value
        End Set
        Get
            Return _CUSTOTEO
        End Get
    End Property

    ''' <summary>
    ''' A plain Integer; nothing here keeps it unique or ordered among a composed article's
    ''' components.
    ''' </summary>
    <DataMember()>
    Public Property Sequencia As Integer
        Set(value As Integer)
            _SEQ = value
        End Set
        Get
            Return _SEQ
        End Get
    End Property

    <DataMember()>
    Public Property StockDisponivel As Double
        Set(value As Double)
            _STKDISP = value
        End Set
        Get
            Return _STKDISP
        End Get
    End Property

End Class
