' Holds the header values of a commercial document as a serializable contract: document type,
' series, year, number, date, party, unloading details, client address, flags, discounts and
' totals. Each DataMember property is a direct read or write of one private field. No value is
' derived from another, and the totals are not computed from any document lines.
' SbsDocumentoComercial exposes this object as DocHeader.
Imports System.Runtime.Serialization

''' <summary>
''' No DataMember sets an Order, so DataContractSerializer writes members in alphabetical order of
''' name rather than in the order declared here.
''' </summary>
<DataContract()>
Public Class SbsDocumentoComercialCab
    Inherits SbsResult

    ''' <summary>
    ''' Only fields read by a DataMember property are serialized, and the exposing property can have
    ''' another name; for example, CliNIF uses m_TerceiroNIF and TotalDocumento uses m_TotalPagar.
    ''' </summary>
    Private m_Tipo As String
    Private m_Numero As Integer
    Private m_Data As Date
    Private m_Terceiro As String
    Private m_Anulado As Boolean
    Private m_TerceiroMorada As String
    Private m_TerceiroNome As String
    Private m_TerceiroCodPostal As String
    Private m_TerceiroLocalidade As String
    Private m_TerceiroNIF As String
    Private m_Moeda As String
    Private m_ModoEntrega As String
    Private m_ModoEntregaId As String
    Private m_Matricula As String
    Private m_Sector As String
    Private m_Serie As String
    Private m_Ano As Integer
    Private m_DescargaMorada As String
    Private m_DescargaLocalidade As String
    Private m_DescargaCodPostal As String
    Private m_DescargaPais As String
    Private m_DescargaData As String
    Private m_DescargaHora As String
    Private m_DescontoGlobal As Double
    Private m_DescontoLinhas As Double
    Private m_RegimeIva As String
    Private m_BlNotasTerceiro As String
    Private m_EncAprovada As Boolean
    Private m_IvaIncluido As Boolean
    Private m_Liquidado As Boolean
    Private m_Observacoes As String
    Private m_ObsTerceiro As String
    Private m_Processo As String
    Private m_TotalMercadoria As Double
    Private m_TotalOutros As Double
    Private m_TotalPortes As Double
    Private mCliNomeVd As String
    Private mCliMoradaVd As String
    Private mCliMorada2Vd As String
    Private mCliLocalidadeVd As String
    Private mCliCodPostalVd As String
    Private m_TotalDescontosCab As Double
    Private m_TotalDescontosLinha As Double
    Private m_TotalIVA As Double
    Private m_TotalPagar As Double
    Private m_Convertido As Boolean
    Private m_TipoPreco As Integer
    Private _EXPDIR As String
    Private _MODOPGT As String
    Private _ONDEENV As String
    Private _ONDEENTR As String
    Private _ONDECOBR As String


    ''' <summary>
    ''' TipoDocumento, Serie, Ano and Numero are separate values with no combined key or check. A
    ''' line's DocOriginalTipo, DocOriginalSerie, DocOriginalAno and DocOriginalNumero use the same
    ''' types.
    ''' </summary>
    <DataMember()>
    Public Property TipoDocumento As String
        Set(value As String)
            m_Tipo = value
        End Set
        Get
            Return m_Tipo
        End Get
    End Property

    ''' <summary>
    ''' An Integer with no enum or range, so any value is stored, including 0, the default.
    ''' </summary>
    <DataMember()>
    Public Property TipoPreco As Integer
        Set(value As Integer)
            m_TipoPreco = value
        End Set
        Get
            Return m_TipoPreco
        End Get
    End Property

    <DataMember()>
    Public Property Sector As String
        Set(value As String)
            m_Sector = value
        End Set
        Get
            Return m_Sector
        End Get
    End Property

    <DataMember()>
    Public Property Serie As String
        Set(value As String)
            m_Serie = value
        End Set
        Get
            Return m_Serie
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 0, like Numero, until set; nothing ties it to the year of Data.
    ''' </summary>
    <DataMember()>
    Public Property Ano As Integer
        Set(value As Integer)
            m_Ano = value
        End Set
        Get
            Return m_Ano
        End Get
    End Property

    <DataMember()>
    Public Property Numero As Integer
        Set(value As Integer)
            m_Numero = value
        End Set
        Get
            Return m_Numero
        End Get
    End Property

    ''' <summary>
    ''' The brackets are VB escape syntax for the identifier, so the property and its serialized
    ''' name are still Data. An unset value is the default Date (MinValue), and that is what gets
    ''' serialized.
    ''' </summary>
    <DataMember()>
    Public Property [Data] As Date
        Set(value As Date)
            m_Data = value
        End Set
        Get
            Return m_Data
        End Get
    End Property

    <DataMember()>
    Public Property Terceiro As String
        Set(value As String)
            m_Terceiro = value
        End Set
        Get
            Return m_Terceiro
        End Get
    End Property

    ''' <summary>
    ''' Anulado, Convertido, Liquidado and IvaIncluido are plain Booleans defaulting to False;
    ''' nothing stops a document from being marked both Anulado and Liquidado.
    ''' </summary>
    <DataMember()>
    Public Property Anulado As Boolean
        Set(value As Boolean)
            m_Anulado = value
        End Set
        Get
            Return m_Anulado
        End Get
    End Property

    <DataMember()>
    Public Property Convertido As Boolean
        Set(value As Boolean)
            m_Convertido = value
        End Set
        Get
            Return m_Convertido
        End Get
    End Property

    <DataMember()>
    Public Property Matricula As String
        Set(value As String)
            m_Matricula = value
        End Set
        Get
            Return m_Matricula
        End Get
    End Property

    ''' <summary>
    ''' The unloading address fields are separate strings with no length limits, independent of the
    ''' client address fields further down.
    ''' </summary>
    <DataMember()>
    Public Property DescargaMorada As String
        Set(value As String)
            m_DescargaMorada = value
        End Set
        Get
            Return m_DescargaMorada
        End Get
    End Property

    <DataMember()>
    Public Property DescargaLocalidade As String
        Set(value As String)
            m_DescargaLocalidade = value
        End Set
        Get
            Return m_DescargaLocalidade
        End Get
    End Property

    <DataMember()>
    Public Property DescargaCodPostal As String
        Set(value As String)
            m_DescargaCodPostal = value
        End Set
        Get
            Return m_DescargaCodPostal
        End Get
    End Property

    <DataMember()>
    Public Property DescargaPais As String
        Set(value As String)
            m_DescargaPais = value
        End Set
        Get
            Return m_DescargaPais
        End Get
    End Property

    ''' <summary>
    ''' Kept as a String, unlike Data, so no date parsing or format check happens here; any text,
    ''' including an empty string, is stored as given.
    ''' </summary>
    <DataMember()>
    Public Property DescargaData As String
        Set(value As String)
            m_DescargaData = value
        End Set
        Get
            Return m_DescargaData
        End Get
    End Property

    <DataMember()>
    Public Property DescargaHora As String
        Set(value As String)
            m_DescargaHora = value
        End Set
        Get
            Return m_DescargaHora
        End Get
    End Property

    ''' <summary>
    ''' Stored as given with no range; nothing here applies it to TotalMercadoria or to the lines.
    ''' </summary>
    <DataMember()>
    Public Property DescontoGlobal As Double
        Set(value As Double)
            m_DescontoGlobal = value
        End Set
        Get
            Return m_DescontoGlobal
        End Get
    End Property

    <DataMember()>
    Public Property DescontoLinhas As Double
        Set(value As Double)
            m_DescontoLinhas = value
        End Set
        Get
            Return m_DescontoLinhas
        End Get
    End Property

    <DataMember()>
    Public Property RegimeIva As String
        Set(value As String)
            m_RegimeIva = value
        End Set
        Get
            Return m_RegimeIva
        End Get
    End Property

    ''' <summary>
    ''' This is a flag only; the class does not convert any total between with-tax and without-tax
    ''' values based on it.
    ''' </summary>
    <DataMember()>
    Public Property IvaIncluido As Boolean
        Set(value As Boolean)
            m_IvaIncluido = value
        End Set
        Get
            Return m_IvaIncluido
        End Get
    End Property

    <DataMember()>
    Public Property Liquidado As Boolean
        Set(value As Boolean)
            m_Liquidado = value
        End Set
        Get
            Return m_Liquidado
        End Get
    End Property

    <DataMember()>
    Public Property Observacoes As String
        Set(value As String)
            m_Observacoes = value
        End Set
        Get
            Return m_Observacoes
        End Get
    End Property

    <DataMember()>
    Public Property Processo As String
        Set(value As String)
            m_Processo = value
        End Set
        Get
            Return m_Processo
        End Get
    End Property

    ''' <summary>
    ''' Totals are stored values, and TotalDocumento is not recomputed from TotalMercadoria,
    ''' TotalOutros and TotalIVA. Setting TotalMercadoria to 100 and TotalIVA to 23 leaves
    ''' TotalDocumento at whatever was last assigned, which is 0 on a new instance.
    ''' </summary>
    <DataMember()>
    Public Property TotalMercadoria As Double
        Set(value As Double)
            m_TotalMercadoria = value
        End Set
        Get
            Return m_TotalMercadoria
        End Get
    End Property

    <DataMember()>
    Public Property TotalOutros As Double
        Set(value As Double)
            m_TotalOutros = value
        End Set
        Get
            Return m_TotalOutros
        End Get
    End Property

    <DataMember()>
    Public Property TotalIVA As Double
        Set(value As Double)
            m_TotalIVA = value
        End Set
        Get
            Return m_TotalIVA
        End Get
    End Property

    <DataMember()>
    Public Property TotalDocumento As Double
        Set(value As Double)
            m_TotalPagar = value
        End Set
        Get
            Return m_TotalPagar
        End Get
    End Property

    ''' <summary>
    ''' The shipping, payment and destination codes from here through OndeCobrar are stored as
    ''' given; nothing checks them against any list.
    ''' </summary>
    <DataMember()>
    Public Property ModoExpedicao As String
        Set(value As String)
            _EXPDIR = value
        End Set
        Get
            Return _EXPDIR
        End Get
    End Property

    <DataMember()>
    Public Property ModoPagamento As String
        Set(value As String)
            _MODOPGT = value
        End Set
        Get
            Return _MODOPGT
        End Get
    End Property

    <DataMember()>
    Public Property OndeEnviarDoc As String
        Set(value As String)
            _ONDEENV = value
        End Set
        Get
            Return _ONDEENV
        End Get
    End Property

    <DataMember()>
    Public Property OndeEntregarMerc As String
        Set(value As String)
            _ONDEENTR = value
        End Set
        Get
            Return _ONDEENTR
        End Get
    End Property

    <DataMember()>
    Public Property OndeCobrar As String
        Set(value As String)
            _ONDECOBR = value
        End Set
        Get
            Return _ONDECOBR
        End Get
    End Property

    ''' <summary>
    ''' The Vd client name and address fields are separate from Terceiro; setting Terceiro does not
    ''' fill them, and they can differ from it.
    ''' </summary>
    <DataMember()>
    Public Property CliNomeVd As String
        Set(value As String)
            mCliNomeVd = value
        End Set
        Get
            Return mCliNomeVd
        End Get
    End Property
    <DataMember()>
    Public Property CliMoradaVd As String
        Set(value As String)
            mCliMoradaVd = value
        End Set
        Get
            Return mCliMoradaVd
        End Get
    End Property

    <DataMember()>
    Public Property CliMorada2Vd As String
        Set(value As String)
            mCliMorada2Vd = value
        End Set
        Get
            Return mCliMorada2Vd
        End Get
    End Property

    <DataMember()>
    Public Property CliLocalidadeVd As String
        Set(value As String)
            mCliLocalidadeVd = value
        End Set
        Get
            Return mCliLocalidadeVd
        End Get
    End Property

    <DataMember()>
    Public Property CliCodPostalVd As String
        Set(value As String)
            mCliCodPostalVd = value
        End Set
        Get
            Return mCliCodPostalVd
        End Get
    End Property

    ''' <summary>
    ''' Backed by m_TerceiroNIF, so the serialized name is CliNIF even though the field is named
    ''' after the Terceiro group.
    ''' </summary>
    <DataMember()>
    Public Property CliNIF As String
        Set(value As String)
            m_TerceiroNIF = value
        End Set
        Get
            Return m_TerceiroNIF
        End Get
    End Property

End Class
