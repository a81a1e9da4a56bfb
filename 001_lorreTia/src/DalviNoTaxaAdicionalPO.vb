' Declares the serializable data records for the Taxa Adicional tables: the main entry
' (SbsTaxaAdicional), a subclass that adds descriptive names next to its codes
' (SbsTaxaAdicionalEx), and the type, level, exception and category records. Each class keeps its
' values in private fields behind public properties marked DataMember, so the data contract
' serializer reads and writes the properties under the property names, never the field names.
' Every record inherits SbsResult. SbsTaxaAdicionalEx inherits SbsTaxaAdicional, so its serialized
' form carries the base members as well as its own. The StringLength attributes are only metadata
' for validators that read them; the setters store any value they are given.
Imports System
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
#Region " Resultados "
#Region "Tabela Taxa Adicional Artigo"
''' <summary>
''' Holds one entry as flat properties. Integer flags are exposed as Boolean. The group, family,
''' subfamily, type, category and level codes are plain strings with no reference to the lookup
''' records below, so any matching against those tables is done by the code that fills these
''' objects.
''' </summary>
<DataContract()>
Public Class SbsTaxaAdicional
    Inherits SbsResult

    ''' <summary>
    ''' The upper-case field names differ from the property names, and only the property names
    ''' appear in serialized data, so renaming a field changes nothing on the wire.
    ''' </summary>
    Private _CODIGO As String
    Private _NOME As String
    Private _GRUPO As String
    Private _FAMILIA As String
    Private _SUBFAMIL As String
    Private _MERCADO As Integer
    Private _AREAS As Integer
    ''' <summary>
    ''' _USAPESOLIQUIDO and _IMPRIMENODOC hold Boolean flags as Integer and are converted in the
    ''' property accessors.
    ''' </summary>
    Private _USAPESOLIQUIDO As Integer
    Private _IMPRIMENODOC As Integer
    Private _TIPODETAXA As String
    Private _CATEGORIA As String
    Private _NIVEL As String
    Private _TIPODECALCULO As Integer
    Private _METODODECALCULO As Integer
    Private _INCIDENCIA As Integer
    Private _VALORKGOULT As Double
    Private _PESOOUVOLLIQUIDO As Double
    Private _VALORUNITARIO As Double
    Private _PERCENTVALOR As Double
    Private _REGIMEIVA As Integer
    Private _TAXAIVA As Double
    Private _TIPODEBEM As Integer
    Private _GRUPCONTABVENDAS As String
    Private _GRUPCONTABCOMPRAS As String
    ''' <summary>
    ''' _DBTS is exposed as DataUltAlteracao. The accessors hand out and take the same array
    ''' reference without copying it, so changing the bytes after reading or assigning the array
    ''' also changes this object's value. Nothing is stored as is, and no empty array is created in
    ''' its place.
    ''' </summary>
    Private _DBTS As Byte()

    ''' <summary>
    ''' The 15-character limit is the same as Artigo and Taxa on SbsTxAdicionalExcepcao.
    ''' </summary>
    <DataMember()>
    <StringLength(15)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(80)>
    Public Property Nome As String
        Get
            Return _NOME
        End Get
        Set(value As String)
            _NOME = value
        End Set
    End Property

    ''' <summary>
    ''' Grupo, Familia and SubFamilia share a 6-character limit, the same as the properties with
    ''' those names on SbsTxAdicionalExcepcao.
    ''' </summary>
    <DataMember()>
    <StringLength(6)>
    Public Property Grupo As String
        Get
            Return _GRUPO
        End Get
        Set(value As String)
            _GRUPO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(6)>
    Public Property Familia As String
        Get
            Return _FAMILIA
        End Get
        Set(value As String)
            _FAMILIA = value
        End Set
    End Property

    <DataMember()>
    <StringLength(6)>
    Public Property SubFamilia As String
        Get
            Return _SUBFAMIL
        End Get
        Set(value As String)
            _SUBFAMIL = value
        End Set
    End Property

    <DataMember()>
    Public Property Mercado As Integer
        Get
            Return _MERCADO
        End Get
        Set(value As Integer)
            _MERCADO = value
        End Set
    End Property

    <DataMember()>
    Public Property Areas As Integer
        Get
            Return _AREAS
        End Get
        Set(value As Integer)
            _AREAS = value
        End Set
    End Property

    ''' <summary>
    ''' CBool treats any non-zero integer as True, so a stored 1 or -1 both read True. The setter
    ''' writes CInt(True), which is -1. A field holding 1 therefore reads True and is written back
    ''' as -1 if the value is reassigned.
    ''' </summary>
    <DataMember()>
    Public Property UsaPesoLiquido As Boolean
        Get
            Return CBool(_USAPESOLIQUIDO)
        End Get
        Set(value As Boolean)
            _USAPESOLIQUIDO = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same encoding as UsaPesoLiquido: True is stored as -1 and False as 0, and any
    ''' non-zero value reads True.
    ''' </summary>
    <DataMember()>
    Public Property ImprimeNoDoc As Boolean
        Get
            Return CBool(_IMPRIMENODOC)
        End Get
        Set(value As Boolean)
            _IMPRIMENODOC = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' TipoTaxa, Categoria and Nivel allow 10 characters. That matches SbsTxAdicionalTipo.Codigo
    ''' and the TipoTaxa and Categoria properties of SbsTxAdicionalCategoria.
    ''' </summary>
    <DataMember()>
    <StringLength(10)>
    Public Property TipoTaxa As String
        Get
            Return _TIPODETAXA
        End Get
        Set(value As String)
            _TIPODETAXA = value
        End Set
    End Property

    <DataMember()>
    <StringLength(10)>
    Public Property Categoria As String
        Get
            Return _CATEGORIA
        End Get
        Set(value As String)
            _CATEGORIA = value
        End Set
    End Property

    <DataMember()>
    <StringLength(10)>
    Public Property Nivel As String
        Get
            Return _NIVEL
        End Get
        Set(value As String)
            _NIVEL = value
        End Set
    End Property

    ''' <summary>
    ''' TipoCalculo, MetodoCalculo and Incidencia are plain integers with no range check here. The
    ''' meaning of each value is set by whatever code reads them.
    ''' </summary>
    <DataMember()>
    Public Property TipoCalculo As Integer
        Get
            Return _TIPODECALCULO
        End Get
        Set(value As Integer)
            _TIPODECALCULO = value
        End Set
    End Property

    <DataMember()>
    Public Property MetodoCalculo As Integer
        Get
            Return _METODODECALCULO
        End Get
        Set(value As Integer)
            _METODODECALCULO = value
        End Set
    End Property

    <DataMember()>
    Public Property Incidencia As Integer
        Get
            Return _INCIDENCIA
        End Get
        Set(value As Integer)
            _INCIDENCIA = value
        End Set
    End Property

    ''' <summary>
    ''' The amounts are Double, so decimal fractions such as 0.1 are held approximately. Totals
    ''' built from them can differ slightly from exact decimal results.
    ''' </summary>
    <DataMember()>
    Public Property ValorQuilosOuLitros As Double
        Get
            Return _VALORKGOULT
        End Get
        Set(value As Double)
            _VALORKGOULT = value
        End Set
    End Property

    <DataMember()>
    Public Property PesoOuVolumeLIquido As Double
        Get
            Return _PESOOUVOLLIQUIDO
        End Get
        Set(value As Double)
            _PESOOUVOLLIQUIDO = value
        End Set
    End Property

    <DataMember()>
    Public Property ValorUnitario As Double
        Get
            Return _VALORUNITARIO
        End Get
        Set(value As Double)
            _VALORUNITARIO = value
        End Set
    End Property

    <DataMember()>
    Public Property PercentagemValor As Double
        Get
            Return _PERCENTVALOR
        End Get
        Set(value As Double)
            _PERCENTVALOR = value
        End Set
    End Property

    ''' <summary>
    ''' TipoDeIVA reads and writes _REGIMEIVA, so searches for the field name will not find the
    ''' serialized name.
    ''' </summary>
    <DataMember()>
    Public Property TipoDeIVA As Integer
        Get
            Return _REGIMEIVA
        End Get
        Set(value As Integer)
            _REGIMEIVA = value
        End Set
    End Property

    <DataMember()>
    Public Property TaxaDeIVA As Double
        Get
            Return _TAXAIVA
        End Get
        Set(value As Double)
            _TAXAIVA = value
        End Set
    End Property

    <DataMember()>
    Public Property TipoDeBem As Integer
        Get
            Return _TIPODEBEM
        End Get
        Set(value As Integer)
            _TIPODEBEM = value
        End Set
    End Property

    ''' <summary>
    ''' Both accounting group codes are limited to 5 characters.
    ''' </summary>
    <DataMember()>
    <StringLength(5)>
    Public Property GrupoContabVendas As String
        Get
            Return _GRUPCONTABVENDAS
        End Get
        Set(value As String)
            _GRUPCONTABVENDAS = value
        End Set
    End Property

    <DataMember()>
    <StringLength(5)>
    Public Property GrupoContabCompras As String
        Get
            Return _GRUPCONTABCOMPRAS
        End Get
        Set(value As String)
            _GRUPCONTABCOMPRAS = value
        End Set
    End Property

    <DataMember()>
    Public Property DataUltAlteracao As Byte()
        Get
            Return _DBTS
        End Get
        Set(value As Byte())
            _DBTS = value
        End Set
    End Property

End Class

''' <summary>
''' Adds a text name next to each code held by SbsTaxaAdicional, plus an integer classification with
''' its own name. Both classes carry DataContract, so serializing an instance of this class writes
''' the inherited members as well as these.
''' </summary>
<DataContract()>
Public Class SbsTaxaAdicionalEx
    Inherits SbsTaxaAdicional

    ''' <summary>
    ''' Each *_DESCR field pairs with a code in the base class. No code here keeps a name in step
    ''' with its code when the code changes, so both must be set together.
    ''' </summary>
    Private _GRUPO_DESCR As String
    Private _FAMILIA_DESCR As String
    Private _SUBFAMIL_DESCR As String
    Private _MERCADO_DESCR As String
    Private _AREAS_DESCR As String
    Private _TIPODETAXA_DESCR As String
    Private _CATEGORIA_DESCR As String
    Private _NIVEL_DESCR As String
    Private _TIPOTXCLASSIFICACAO As Integer
    Private _TIPOTXCLASSIFICACAO_DESCR As String

    <DataMember()>
    <StringLength(50)>
    Public Property GrupoNome As String
        Get
            Return _GRUPO_DESCR
        End Get
        Set(value As String)
            _GRUPO_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property FamiliaNome As String
        Get
            Return _FAMILIA_DESCR
        End Get
        Set(value As String)
            _FAMILIA_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property SubFamiliaNome As String
        Get
            Return _SUBFAMIL_DESCR
        End Get
        Set(value As String)
            _SUBFAMIL_DESCR = value
        End Set
    End Property

    ''' <summary>
    ''' MercadoNome and AreaNome are text for the integer Mercado and Areas properties of the base
    ''' class.
    ''' </summary>
    <DataMember()>
    <StringLength(50)>
    Public Property MercadoNome As String
        Get
            Return _MERCADO_DESCR
        End Get
        Set(value As String)
            _MERCADO_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property AreaNome As String
        Get
            Return _AREAS_DESCR
        End Get
        Set(value As String)
            _AREAS_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property TipoTaxaNome As String
        Get
            Return _TIPODETAXA_DESCR
        End Get
        Set(value As String)
            _TIPODETAXA_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property CategoriaNome As String
        Get
            Return _CATEGORIA_DESCR
        End Get
        Set(value As String)
            _CATEGORIA_DESCR = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property NivelNome As String
        Get
            Return _NIVEL_DESCR
        End Get
        Set(value As String)
            _NIVEL_DESCR = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _TIPOTXCLASSIFICACAO, and ClassificacaoTipoTxNome holds its text of up to
    ''' 50 characters.
    ''' </summary>
    <DataMember()>
    Public Property ClassificacaoTipoTx As Integer
        Get
            Return _TIPOTXCLASSIFICACAO
        End Get
        Set(value As Integer)
            _TIPOTXCLASSIFICACAO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property ClassificacaoTipoTxNome As String
        Get
            Return _TIPOTXCLASSIFICACAO_DESCR
        End Get
        Set(value As String)
            _TIPOTXCLASSIFICACAO_DESCR = value
        End Set
    End Property

End Class
#End Region

#Region "Tabela Tipo"
''' <summary>
''' One entry of the type table: a code, a description and an integer classification.
''' </summary>
<DataContract()>
Public Class SbsTxAdicionalTipo
    Inherits SbsResult

    Private _CODIGO As String
    Private _DESCRICA As String
    Private _TIPOECO As Integer

    <DataMember()>
    <StringLength(10)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCRICA
        End Get
        Set(value As String)
            _DESCRICA = value
        End Set
    End Property

    ''' <summary>
    ''' Classificacao is backed by _TIPOECO. Only the property name appears in serialized data.
    ''' </summary>
    <DataMember()>
    Public Property Classificacao As Integer
        Get
            Return _TIPOECO
        End Get
        Set(value As Integer)
            _TIPOECO = value
        End Set
    End Property

End Class
#End Region

#Region "Tabela Nível"
''' <summary>
''' Code and description share a 6-character limit.
''' </summary>
<DataContract()>
Public Class SbsTxAdicionalNivel
    Inherits SbsResult

    Private _CODIGO As String
    Private _DESCRICA As String

    <DataMember()>
    <StringLength(6)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(6)>
    Public Property Descricao As String
        Get
            Return _DESCRICA
        End Get
        Set(value As String)
            _DESCRICA = value
        End Set
    End Property
End Class
#End Region

#Region "Tabela Excepção"
''' <summary>
''' One exception entry: group, family, subfamily and item references, a Taxa code, a quantity and a
''' flag. The string limits match the fields with the same role on SbsTaxaAdicional: 6 for grouping
''' codes and 15 for the item and the Taxa code.
''' </summary>
<DataContract()>
Public Class SbsTxAdicionalExcepcao
    Inherits SbsResult

    Private _GRUPO As String
    Private _FAMILIA As String
    Private _SUBFAM As String
    Private _ARTIGO As String
    Private _ECOVALOR As String
    Private _QTDEXCEP As Double
    Private _NINCDECL As Integer

    <DataMember()>
    <StringLength(6)>
    Public Property Grupo As String
        Get
            Return _GRUPO
        End Get
        Set(value As String)
            _GRUPO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(6)>
    Public Property Familia As String
        Get
            Return _FAMILIA
        End Get
        Set(value As String)
            _FAMILIA = value
        End Set
    End Property

    <DataMember()>
    <StringLength(6)>
    Public Property SubFamilia As String
        Get
            Return _SUBFAM
        End Get
        Set(value As String)
            _SUBFAM = value
        End Set
    End Property

    <DataMember()>
    <StringLength(15)>
    Public Property Artigo As String
        Get
            Return _ARTIGO
        End Get
        Set(value As String)
            _ARTIGO = value
        End Set
    End Property

    ''' <summary>
    ''' Taxa is backed by _ECOVALOR and allows 15 characters, the same as SbsTaxaAdicional.Codigo.
    ''' </summary>
    <DataMember()>
    <StringLength(15)>
    Public Property Taxa As String
        Get
            Return _ECOVALOR
        End Get
        Set(value As String)
            _ECOVALOR = value
        End Set
    End Property

    <DataMember()>
    Public Property Quantidade As Double
        Get
            Return _QTDEXCEP
        End Get
        Set(value As Double)
            _QTDEXCEP = value
        End Set
    End Property

    ''' <summary>
    ''' ExcluirNasDeclaracoes stores -1 for True and 0 for False, which is the same encoding CInt
    ''' gives the Boolean properties of SbsTaxaAdicional.
    ''' </summary>
    <DataMember()>
    Public Property ExcluirNasDeclaracoes As Boolean
        Get
            ' IIf evaluates both branches before choosing one, which is harmless here because both
            ' are constants. Any non-zero stored value reads True, so a stored 1 reads True and is
            ' written back as -1.
            Return CBool(IIf(_NINCDECL = 0, False, True))
        End Get
        Set(value As Boolean)
            _NINCDECL = CInt(IIf(value, -1, 0))
        End Set
    End Property

End Class

#End Region

#Region "Tabela Categoria"
''' <summary>
''' Links a category code to a tax type code. TipoTaxa is backed by _ECOTAXA and Categoria by
''' _CODIGO. Both allow 10 characters, like the properties with the same names on SbsTaxaAdicional,
''' while Descricao allows 100.
''' </summary>
<DataContract()>
Public Class SbsTxAdicionalCategoria
    Inherits SbsResult

    Private _ECOTAXA As String
    Private _CODIGO As String
    Private _DESCRICA As String

    <DataMember()>
    <StringLength(10)>
    Public Property TipoTaxa As String
        Get
            Return _ECOTAXA
        End Get
        Set(value As String)
            _ECOTAXA = value
        End Set
    End Property

    <DataMember()>
    <StringLength(10)>
    Public Property Categoria As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    <StringLength(100)>
    Public Property Descricao As String
        Get
            Return _DESCRICA
        End Get
        Set(value As String)
            _DESCRICA = value
        End Set
    End Property
End Class

#End Region
#End Region
