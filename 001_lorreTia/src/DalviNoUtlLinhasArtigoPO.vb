' Declares the request and response records for three kinds of line: sales lines with client
' fields, Encomendas lines with client fields and a reserved quantity, and Compras lines with
' ForCodigo and ForNome. Each kind has an Input class with the caller's values (a user id, a Top
' count and the item code, plus description, client code and NIF for sales). Each also has an
' Output class, derived from SbsResult, whose Linhas list holds the row records. Rows travel only
' inside that list, so one Output carries one result for the whole set of rows.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations

#Region "Utils - Linhas Artigo"
''' <summary>
''' Uses auto-implemented properties and has no constructor, so an unset TopVendas is 0 and unset
''' strings are Nothing. Code reading these inputs has to handle those defaults. Unlike the Output
''' classes, this class does not inherit SbsResult.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasVendaClienteInput
    <DataMember()>
    Public Property Userid As String
    <DataMember()>
    Public Property TopVendas As Integer
    <DataMember()>
    Public Property CodigoArtigo As String
    <DataMember()>
    Public Property DescricaoArtigo As String
    <DataMember()>
    Public Property CodigoCliente As String
    <DataMember()>
    Public Property NifCliente As String
End Class
<DataContract()>
Public Class SbsUtlLinhasVendaClienteOutput
    Inherits SbsResult


    <DataMember()>
    Public Property Linhas As List(Of SbsUtlLinhasVendaCliente)
    ''' <summary>
    ''' Creating the list here lets code that builds a response call Linhas.Add straight away. The
    ''' data contract serializer does not run constructors when it reads data, so a received Output
    ''' whose Linhas element is missing has Linhas set to Nothing, not an empty list.
    ''' </summary>
    Public Sub New()
        Linhas = New List(Of SbsUtlLinhasVendaCliente)
    End Sub
End Class

''' <summary>
''' One sales line, which does not inherit SbsResult. The outcome is reported once, on the Output
''' that holds the list.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasVendaCliente
    ''' <summary>
    ''' TipoDocumento, Serie, NumDocumento, Ano and NumLinha together carry the reference of the
    ''' document line.
    ''' </summary>
    Private _TipoDocumento As String
    Private _Serie As String
    Private _NumDocumento As Integer
    Private _Ano As Integer
    Private _NumLinha As Integer
    ''' <summary>
    ''' _Data is a String, so the date format is whatever the filling code writes. Comparing or
    ''' sorting these values compares text, not dates.
    ''' </summary>
    Private _Data As String
    Private _CliCodigo As String
    Private _CliNome As String
    Private _ArtCodigo As String
    Private _ArtDescr As String
    ''' <summary>
    ''' Quantity and prices are Double while _Desconto is a String. The discount travels as text,
    ''' and no arithmetic combines it with the prices here.
    ''' </summary>
    Private _Quant As Double
    Private _PrUnit As Double
    Private _PrUnitLiquido As Double
    Private _ValorLinha As Double
    Private _Desconto As String

    <DataMember()>
    Public Property TipoDocumento As String
        Get
            Return _TipoDocumento
        End Get
        Set(value As String)
            _TipoDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Serie As String
        Get
            Return _Serie
        End Get
        Set(value As String)
            _Serie = value
        End Set
    End Property
    <DataMember()>
    Public Property NumDocumento As Integer
        Get
            Return _NumDocumento
        End Get
        Set(value As Integer)
            _NumDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Ano As Integer
        Get
            Return _Ano
        End Get
        Set(value As Integer)
            _Ano = value
        End Set
    End Property
    <DataMember()>
    Public Property NumLinha As Integer
        Get
            Return _NumLinha
        End Get
        Set(value As Integer)
            _NumLinha = value
        End Set
    End Property
    <DataMember()>
    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(value As String)
            _Data = value
        End Set
    End Property
    <DataMember()>
    Public Property CliCodigo As String
        Get
            Return _CliCodigo
        End Get
        Set(value As String)
            _CliCodigo = value
        End Set
    End Property
    <DataMember()>
    Public Property CliNome As String
        Get
            Return _CliNome
        End Get
        Set(value As String)
            _CliNome = value
        End Set
    End Property
    <DataMember()>
    Public Property ArtCodigo As String
        Get
            Return _ArtCodigo
        End Get
        Set(value As String)
            _ArtCodigo = value
        End Set
    End Property
    <DataMember()>
    Public Property ArtDescr As String
        Get
            Return _ArtDescr
        End Get
        Set(value As String)
            _ArtDescr = value
        End Set
    End Property
    <DataMember()>
    Public Property Quant As Double
        Get
            Return _Quant
        End Get
        Set(value As Double)
            _Quant = value
        End Set
    End Property
    <DataMember()>
    Public Property PrUnit As Double
        Get
            Return _PrUnit
        End Get
        Set(value As Double)
            _PrUnit = value
        End Set
    End Property
    <DataMember()>
    Public Property PrUnitLiquido As Double
        Get
            Return _PrUnitLiquido
        End Get
        Set(value As Double)
            _PrUnitLiquido = value
        End Set
    End Property
    <DataMember()>
    Public Property ValorLinha As Double
        Get
            Return _ValorLinha
        End Get
        Set(value As Double)
            _ValorLinha = value
        End Set
    End Property
    ''' <summary>
    ''' Serialized as DescontoLinha, the property name, not as _Desconto.
    ''' </summary>
    <DataMember()>
    Public Property DescontoLinha As String
        Get
            Return _Desconto
        End Get
        Set(value As String)
            _Desconto = value
        End Set
    End Property
End Class
#End Region

#Region "Utils - Linhas Encomendas Cliente"
''' <summary>
''' Same shape as the sales input without the description and client fields. TopEncomendas is 0 when
''' unset.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasEncomendasClienteInput
    <DataMember()>
    Public Property Userid As String
    <DataMember()>
    Public Property TopEncomendas As Integer
    <DataMember()>
    Public Property CodigoArtigo As String

End Class
<DataContract()>
Public Class SbsUtlLinhasEncomendasClienteOutput
    Inherits SbsResult

    <DataMember()>
    Public Property Linhas As List(Of SbsUtlLinhasEncomendasCliente)
    Public Sub New()
        ' As in the sales output, this list exists only for objects built with New, not for
        ' deserialized ones.
        Linhas = New List(Of SbsUtlLinhasEncomendasCliente)
    End Sub
End Class


''' <summary>
''' Carries the same document reference and client fields as SbsUtlLinhasVendaCliente, but has no
''' item or price fields and adds QuantReservada next to Quant. Nothing here checks that the
''' reserved quantity stays within Quant.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasEncomendasCliente

    Private _TipoDocumento As String
    Private _Serie As String
    Private _NumDocumento As Integer
    Private _Ano As Integer
    Private _NumLinha As Integer
    Private _Data As String
    Private _CliCodigo As String
    Private _CliNome As String
    Private _Quant As Double
    ''' <summary>
    ''' QuantReservada is a Double like Quant, so a fractional or negative value is stored without
    ''' any check.
    ''' </summary>
    Private _QuantReservada As Double

    <DataMember()>
    Public Property TipoDocumento As String
        Get
            Return _TipoDocumento
        End Get
        Set(value As String)
            _TipoDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Serie As String
        Get
            Return _Serie
        End Get
        Set(value As String)
            _Serie = value
        End Set
    End Property
    <DataMember()>
    Public Property NumDocumento As Integer
        Get
            Return _NumDocumento
        End Get
        Set(value As Integer)
            _NumDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Ano As Integer
        Get
            Return _Ano
        End Get
        Set(value As Integer)
            _Ano = value
        End Set
    End Property
    <DataMember()>
    Public Property NumLinha As Integer
        Get
            Return _NumLinha
        End Get
        Set(value As Integer)
            _NumLinha = value
        End Set
    End Property
    <DataMember()>
    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(value As String)
            _Data = value
        End Set
    End Property
    <DataMember()>
    Public Property CliCodigo As String
        Get
            Return _CliCodigo
        End Get
        Set(value As String)
            _CliCodigo = value
        End Set
    End Property
    <DataMember()>
    Public Property CliNome As String
        Get
            Return _CliNome
        End Get
        Set(value As String)
            _CliNome = value
        End Set
    End Property
    <DataMember()>
    Public Property Quant As Double
        Get
            Return _Quant
        End Get
        Set(value As Double)
            _Quant = value
        End Set
    End Property
    <DataMember()>
    Public Property QuantReservada As Double
        Get
            Return _QuantReservada
        End Get
        Set(value As Double)
            _QuantReservada = value
        End Set
    End Property

End Class
#End Region

#Region "Utils - Linhas Compras Artigo"
''' <summary>
''' Same shape as the Encomendas input. TopCompras is 0 when unset, and the strings are Nothing.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasComprasArtigoInput
    <DataMember()>
    Public Property Userid As String
    <DataMember()>
    Public Property TopCompras As Integer
    <DataMember()>
    Public Property CodigoArtigo As String

End Class
<DataContract()>
Public Class SbsUtlLinhasComprasArtigoOutput
    Inherits SbsResult

    <DataMember()>
    Public Property Linhas As List(Of SbsUtlLinhasComprasArtigo)
    Public Sub New()
        ' Filled only for objects built with New. The deserializer leaves Linhas as whatever the
        ' incoming data provides.
        Linhas = New List(Of SbsUtlLinhasComprasArtigo)
    End Sub
End Class

''' <summary>
''' Unlike the sales and Encomendas row classes, this row class inherits SbsResult, so each row is
''' itself an SbsResult as well as an item of the Output list.
''' </summary>
<DataContract()>
Public Class SbsUtlLinhasComprasArtigo
    Inherits SbsResult

    Private _TipoDocumento As String
    Private _Serie As String
    Private _NumDocumento As Integer
    ''' <summary>
    ''' _VossoNumDocumento is a String while NumDocumento is an Integer, so it can hold references
    ''' that contain non-digit characters, leading zeros or separators.
    ''' </summary>
    Private _VossoNumDocumento As String
    Private _Ano As Integer
    Private _NumLinha As Integer
    Private _Data As String
    ''' <summary>
    ''' ForCodigo and ForNome take the place of the client code and name used by the other two row
    ''' classes.
    ''' </summary>
    Private _ForCodigo As String
    Private _ForNome As String
    ''' <summary>
    ''' Quant is the only quantity in this row; there are no price or reserved-quantity fields.
    ''' </summary>
    Private _Quant As Double

    <DataMember()>
    Public Property TipoDocumento As String
        Get
            Return _TipoDocumento
        End Get
        Set(value As String)
            _TipoDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Serie As String
        Get
            Return _Serie
        End Get
        Set(value As String)
            _Serie = value
        End Set
    End Property
    <DataMember()>
    Public Property NumDocumento As Integer
        Get
            Return _NumDocumento
        End Get
        Set(value As Integer)
            _NumDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property VossoNumDocumento As String
        Get
            Return _VossoNumDocumento
        End Get
        Set(value As String)
            _VossoNumDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property Ano As Integer
        Get
            Return _Ano
        End Get
        Set(value As Integer)
            _Ano = value
        End Set
    End Property
    <DataMember()>
    Public Property NumLinha As Integer
        Get
            Return _NumLinha
        End Get
        Set(value As Integer)
            _NumLinha = value
        End Set
    End Property
    <DataMember()>
    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(value As String)
            _Data = value
        End Set
    End Property
    <DataMember()>
    Public Property ForCodigo As String
        Get
            Return _ForCodigo
        End Get
        Set(value As String)
            _ForCodigo = value
        End Set
    End Property
    <DataMember()>
    Public Property ForNome As String
        Get
            Return _ForNome
        End Get
        Set(value As String)
            _ForNome = value
        End Set
    End Property

    <DataMember()>
    Public Property Quant As Double
        Get
            Return _Quant
        End Get
        Set(value As Double)
            _Quant = value
        End Set
    End Property
End Class
#End Region
