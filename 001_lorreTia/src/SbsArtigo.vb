' Holds one article record as a serializable data contract in which each DataMember property reads
' or writes one private field, and no member computes anything from another. Three flags keep a
' Short that is -1 or 0 behind a Boolean property. The price, stock, quantity and weight values
' keep a Decimal behind a Double property, so every get and set converts between the two types.
' The data annotation attributes set limits only for validators that read them; the setters accept
' any value.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

''' <summary>
''' No DataMember sets a Name, so each serialized element takes its property's name: renaming a
''' property changes the wire format, while renaming a backing field does not.
''' </summary>
<DataContract()>
Public Class SbsArtigo
    Inherits SbsResult

    ''' <summary>
    ''' Private fields are not DataMembers, so only the properties travel when an instance is
    ''' serialized, and deserialization writes values back through the setters.
    ''' </summary>
    Private _CODIGO As String
    Private _NOME As String
    Private _ARTSUBST As String
    ''' <summary>
    ''' Holds -1 for true and 0 for false, matching the integer value of a VB True; within this
    ''' class only the ControlaStocks setter writes it.
    ''' </summary>
    Private _CTRSTOCK As Short
    Private _ARTOUDES As Short
    Private _FAMILIA As String
    Private _INACTIVO As Short
    Private _IVA As Short
    ''' <summary>
    ''' Decimal storage behind a Double property; every Decimal field from here through _VOLUME
    ''' follows the same pairing.
    ''' </summary>
    Private _TXIVA As Decimal
    Private _OBSERV As String
    Private _PVP1CIVA As Decimal
    Private _PVP1SIVA As Decimal
    Private _PVP2CIVA As Decimal
    Private _PVP2SIVA As Decimal
    Private _PVP3CIVA As Decimal
    Private _PVP3SIVA As Decimal
    Private _STDISP As Decimal
    Private _ULTPRCOM As Decimal
    Private _TOTENCFO As Decimal
    Private _TOTENCCL As Decimal
    Private _UNBASE As String
    Private _UNEMB As String
    Private _QTDMINEN As Decimal
    Private _PESO As Decimal
    Private _PESOLIQ As Decimal
    Private _VOLUME As Decimal
    ''' <summary>
    ''' The setter stores the array reference it is given and the getter returns that same array, so
    ''' a caller that edits the returned bytes changes this instance.
    ''' </summary>
    Private _DTULTALTERACAO As Byte()
    Private _DTULTALTERACAOEMASCII As String
    Private _MEDHOR As String
    Private _MEDVERT As String
    Private _CODREF As String
    Private _TMHOR As String
    Private _TMVER As String
    Private _BLNOTAS As String
    Private _WEBENABLE As Boolean

    ''' <summary>
    ''' Key and StringLength(25) apply only where data annotation validation runs; a 26-character
    ''' code passes through the setter unchanged but fails such validation.
    ''' </summary>
    <DataMember(), Key, StringLength(25)>
    Public Property Codigo As String
        Set(value As String)
            _CODIGO = value
        End Set
        Get
            Return _CODIGO
        End Get
    End Property

    <DataMember(), StringLength(255)>
    Public Property Nome As String
        Set(value As String)
            _NOME = value
        End Set
        Get
            Return _NOME
        End Get
    End Property

    <DataMember(), StringLength(25)>
    Public Property ArtigoSubstituto As String
        Set(value As String)
            _ARTSUBST = value
        End Set
        Get
            Return _ARTSUBST
        End Get
    End Property

    <DataMember()>
    Public Property ControlaStocks As Boolean
        Set(value As Boolean)
            ' True stores -1 and False stores 0; the getter tests for non-zero, so a new instance,
            ' whose field starts at 0, reads False.
            If value = True Then
                _CTRSTOCK = -1
            Else
                _CTRSTOCK = 0
            End If
        End Set
        Get
            Return (_CTRSTOCK <> 0)
        End Get
    End Property

    <DataMember()>
    Public Property Descritor As Boolean
        Set(value As Boolean)
            ' Same -1/0 encoding as ControlaStocks, kept in _ARTOUDES.
            If value = True Then
                _ARTOUDES = -1
            Else
                _ARTOUDES = 0
            End If
        End Set
        Get
            Return (_ARTOUDES <> 0)
        End Get
    End Property

    <DataMember(), StringLength(6)>
    Public Property Familia As String
        Set(value As String)
            _FAMILIA = value
        End Set
        Get
            Return _FAMILIA
        End Get
    End Property

    <DataMember()>
    Public Property Inactivo As Boolean
        Set(value As Boolean)
            ' Same -1/0 encoding, so a new instance reads False until this is set.
            If value = True Then
                _INACTIVO = -1
            Else
                _INACTIVO = 0
            End If
        End Set
        Get
            Return (_INACTIVO <> 0)
        End Get
    End Property

    ''' <summary>
    ''' The Short is stored and returned unchanged, unlike TaxaIva, which passes through a Decimal.
    ''' </summary>
    <DataMember()>
    Public Property Iva As Short
        Set(value As Short)
            _IVA = value
        End Set
        Get
            Return _IVA
        End Get
    End Property

    ''' <summary>
    ''' The setter narrows Double to Decimal, which throws OverflowException for NaN, infinity or a
    ''' magnitude beyond the Decimal range. That conversion keeps about 15 significant digits, so
    ''' 0.30000000000000004 is stored and read back as 0.3.
    ''' </summary>
    <DataMember()>
    Public Property TaxaIva As Double
        Set(value As Double)
            _TXIVA = value
        End Set
        Get
            Return _TXIVA
        End Get
    End Property

    <DataMember(), StringLength(80)>
    Public Property Observacoes As String
        Set(value As String)
            _OBSERV = value
        End Set
        Get
            Return _OBSERV
        End Get
    End Property

    ''' <summary>
    ''' Each of the three price levels keeps a with-tax value and a without-tax value in separate
    ''' fields; neither is derived from the other or from TaxaIva, so setting one leaves its pair
    ''' unchanged.
    ''' </summary>
    <DataMember()>
    Public Property Pvp1ComIva As Double
        Set(value As Double)
            _PVP1CIVA = value
        End Set
        Get
            Return _PVP1CIVA
        End Get
    End Property

    <DataMember()>
    Public Property Pvp1SemIva As Double
        Set(value As Double)
            _PVP1SIVA = value
        End Set
        Get
            Return _PVP1SIVA
        End Get
    End Property

    <DataMember()>
    Public Property Pvp2ComIva As Double
        Set(value As Double)
            _PVP2CIVA = value
        End Set
        Get
            Return _PVP2CIVA
        End Get
    End Property

    <DataMember()>
    Public Property Pvp2SemIva As Double
        Set(value As Double)
            _PVP2SIVA = value
        End Set
        Get
            Return _PVP2SIVA
        End Get
    End Property

    <DataMember()>
    Public Property Pvp3ComIva As Double
        Set(value As Double)
            _PVP3CIVA = value
        End Set
        Get
            Return _PVP3CIVA
        End Get
    End Property

    <DataMember()>
    Public Property Pvp3SemIva As Double
        Set(value As Double)
            _PVP3SIVA = value
        End Set
        Get
            Return _PVP3SIVA
        End Get
    End Property

    ''' <summary>
    ''' Stored as given and not computed from TotalEncFornecedor or TotalEncCliente; all three are
    ''' independent values.
    ''' </summary>
    <DataMember()>
    Public Property StockDisponivel As Double
        Set(value As Double)
            _STDISP = value
        End Set
        Get
            Return _STDISP
        End Get
    End Property

    <DataMember()>
    Public Property UltimoPrCompra As Double
        Set(value As Double)
            _ULTPRCOM = value
        End Set
        Get
            Return _ULTPRCOM
        End Get
    End Property

    <DataMember()>
    Public Property TotalEncFornecedor As Double
        Set(value As Double)
            _TOTENCFO = value
        End Set
        Get
            Return _TOTENCFO
        End Get
    End Property

    <DataMember()>
    Public Property TotalEncCliente As Double
        Set(value As Double)
            _TOTENCCL = value
        End Set
        Get
            Return _TOTENCCL
        End Get
    End Property

    <DataMember(), StringLength(5)>
    Public Property UnidadeBase As String
        Set(value As String)
            _UNBASE = value
        End Set
        Get
            Return _UNBASE
        End Get
    End Property

    <DataMember(), StringLength(5)>
    Public Property UnidadeEmbalagem As String
        Set(value As String)
            _UNEMB = value
        End Set
        Get
            Return _UNEMB
        End Get
    End Property

    ''' <summary>
    ''' No range is declared, so zero or negative values are kept as given.
    ''' </summary>
    <DataMember()>
    Public Property EncomendaMinima As Double
        Set(value As Double)
            _QTDMINEN = value
        End Set
        Get
            Return _QTDMINEN
        End Get
    End Property

    ''' <summary>
    ''' PesoBruto and PesoLiquido are independent; nothing checks one against the other.
    ''' </summary>
    <DataMember()>
    Public Property PesoBruto As Double
        Set(value As Double)
            _PESO = value
        End Set
        Get
            Return _PESO
        End Get
    End Property

    <DataMember()>
    Public Property PesoLiquido As Double
        Set(value As Double)
            _PESOLIQ = value
        End Set
        Get
            Return _PESOLIQ
        End Get
    End Property

    <DataMember()>
    Public Property Volume As Double
        Set(value As Double)
            _VOLUME = value
        End Set
        Get
            Return _VOLUME
        End Get
    End Property

    <DataMember()>
    Public Property DataUltAlteracao As Byte()
        Set(value As Byte())
            _DTULTALTERACAO = value
        End Set
        Get
            Return _DTULTALTERACAO
        End Get
    End Property

    ''' <summary>
    ''' These four measure fields use the same backing field names as SbsArtigoMedidas, which
    ''' exposes them under other property names and without length limits; here each is limited to
    ''' 10 characters for validation.
    ''' </summary>
    <DataMember(), StringLength(10)>
    Public Property MedidaHorizontal As String
        Set(value As String)
            _MEDHOR = value
        End Set
        Get
            Return _MEDHOR
        End Get
    End Property

    <DataMember(), StringLength(10)>
    Public Property MedidaVertical As String
        Set(value As String)
            _MEDVERT = value
        End Set
        Get
            Return _MEDVERT
        End Get
    End Property

    <DataMember(), StringLength(10)>
    Public Property TipoMedidaHorizontal As String
        Set(value As String)
            _TMHOR = value
        End Set
        Get
            Return _TMHOR
        End Get
    End Property

    <DataMember(), StringLength(10)>
    Public Property TipoMedidaVertical As String
        Set(value As String)
            _TMVER = value
        End Set
        Get
            Return _TMVER
        End Get
    End Property

    <DataMember(), StringLength(15)>
    Public Property CodigoReferencia As String
        Set(value As String)
            _CODREF = value
        End Set
        Get
            Return _CODREF
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other strings, this property declares no StringLength, so validation applies no
    ''' length limit to it.
    ''' </summary>
    <DataMember()>
    Public Property BlocoNotas As String
        Set(value As String)
            _BLNOTAS = value
        End Set
        Get
            Return _BLNOTAS
        End Get
    End Property

    ''' <summary>
    ''' A plain Boolean field, not the -1/0 Short encoding used by the other three flags.
    ''' </summary>
    <DataMember()>
    Public Property WebEnable As Boolean
        Set(value As Boolean)
            _WEBENABLE = value
        End Set
        Get
            Return _WEBENABLE
        End Get
    End Property

    Public Enum EnumTipoDeBem
        Todos = 0
        Mercadorias = 1
        Servicos = 2
        Activos = 3
        OutrosBens = 4
    End Enum

End Class
