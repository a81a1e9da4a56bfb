' Contracts for listing supplier order lines of one article: the input gives a user id, a line
' limit and the article code, and the output, which extends SbsResult, carries a list of
' SbsUtlLinhasEncomendasFornecedor. Each line holds the document type, series, number and year,
' the line number, a date, the supplier code and name, and a Double quantity.
Imports System.Runtime.Serialization


''' <summary>
''' This class has no DataContract attribute, so DataContractSerializer treats it as a plain type
''' and serializes its public read-write properties by name; the DataMember marks on it do not
''' change that.
''' </summary>
Public Class SbsUtlLinhasEncomendasFornecedorInput
    <DataMember()> Public Property Userid As String
    ''' <summary>
    ''' TopEncomendas is an Integer with no range check here; a missing element deserializes as 0.
    ''' </summary>
    <DataMember()> Public Property TopEncomendas As Integer
    <DataMember()> Public Property CodigoArtigo As String
End Class

Public Class SbsUtlLinhasEncomendasFornecedorOutput
    Inherits SbsResult
    <DataMember()> Public Property Linhas As New List(Of SbsUtlLinhasEncomendasFornecedor)
End Class

<DataContract()> Public Class SbsUtlLinhasEncomendasFornecedor
    Private _TipoDocumento As String
    <DataMember()> Public Property TipoDocumento() As String
        Get
            Return _TipoDocumento
        End Get
        Set(ByVal value As String)
            _TipoDocumento = value
        End Set
    End Property

    Private _Serie As String
    <DataMember()> Public Property Serie() As String
        Get
            Return _Serie
        End Get
        Set(ByVal value As String)
            _Serie = value
        End Set
    End Property


    Private _NumDocumento As Integer
    <DataMember()> Public Property NumDocumento() As Integer
        Get
            Return _NumDocumento
        End Get
        Set(ByVal value As Integer)
            _NumDocumento = value
        End Set
    End Property

    Private _Ano As Integer
    <DataMember()> Public Property Ano() As Integer
        Get
            Return _Ano
        End Get
        Set(ByVal value As Integer)
            _Ano = value
        End Set
    End Property

    Private _NumLinha As Integer
    <DataMember()> Public Property NumLinha() As Integer
        Get
            Return _NumLinha
        End Get
        Set(ByVal value As Integer)
            _NumLinha = value
        End Set
    End Property

    Private _Data As String
    ''' <summary>
    ''' The date travels as a String, so its format is whatever the sender writes; nothing here
    ''' parses or checks it.
    ''' </summary>
    <DataMember()> Public Property Data() As String
        Get
            Return _Data
        End Get
        Set(ByVal value As String)
            _Data = value
        End Set
    End Property

    Private _ForCodigo As String
    <DataMember()> Public Property ForCodigo() As String
        Get
            Return _ForCodigo
        End Get
        Set(ByVal value As String)
            _ForCodigo = value
        End Set
    End Property


    Private _ForNome As String
    <DataMember()> Public Property ForNome() As String
        Get
            Return _ForNome
        End Get
        Set(ByVal value As String)
            _ForNome = value
        End Set
    End Property

    Private _Quant As Double
    <DataMember()> Public Property Quant() As Double
        Get
            Return _Quant
        End Get
        Set(ByVal value As Double)
            _Quant = value
        End Set
    End Property

End Class
