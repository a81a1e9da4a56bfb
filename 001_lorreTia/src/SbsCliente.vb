' Carries one customer record as a data contract: every private field is exposed through a
' property marked DataMember. The serializer therefore writes the properties, not the fields, and
' uses the property names. The result status inherited from SbsResult travels in the same object
' as the customer data. Most properties pass values through unchanged, but Inactivo, Plafond and
' DescontoCabecalho convert between the field type and the property type on every read and write.
' The StringLength limits are only metadata for validation; no setter checks them.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Classe de Cliente
''' </summary>
<DataContract()>
Public Class SbsCliente
    Inherits SbsResult
    ''' <summary>
    ''' Código do Cliente 
    ''' </summary>
    Private _CODIGO As String
    ''' <summary>
    ''' Nome
    ''' </summary>
    Private _NOME As String
    ''' <summary>
    ''' Morada
    ''' </summary>
    Private _MORADA As String
    ''' <summary>
    ''' Localidade
    ''' </summary>
    Private _LOCAL As String
    ''' <summary>
    ''' Codigo Postal
    ''' </summary>
    Private _CDPOSTAL As String

    ''' <summary>
    ''' Telefone
    ''' </summary>
    Private _TELEF As String
    ''' <summary>
    ''' FAX
    ''' </summary>
    Private _FAX As String
    ''' <summary>
    ''' Telemovel
    ''' </summary>
    Private _TELEX As String


    ''' <summary>
    ''' Número de Contribuinte
    ''' </summary>
    Private _NCONTRIB As String

    ''' <summary>
    ''' Observacoes 
    ''' </summary>
    Private _OBSERV As String
    ''' <summary>
    ''' Observacoes Complementares 
    ''' </summary>
    Private _OBS2 As String
    ''' <summary>
    ''' Pais 
    ''' </summary>
    Private _PAIS As String
    ''' <summary>
    ''' Designação do Pais 
    ''' </summary>
    Private _PAISDESCR As String
    ''' <summary>
    ''' Email 
    ''' </summary>
    Private _EMAIL As String
    ''' <summary>
    ''' Inactivo 
    ''' </summary>
    Private _INACTIVO As Int16
    ''' <summary>
    ''' Site Web 
    ''' </summary>
    Private _SITIO As String
    ''' <summary>
    ''' UserID 
    ''' </summary>
    Private _USERID As String
    ''' <summary>
    ''' Password
    ''' </summary>
    Private _PASSWORD As String
    ''' <summary>
    ''' Zona Geografica
    ''' </summary>
    Private _ZONAGEO As String
    ''' <summary>
    ''' Designação da Zona Geografica
    ''' </summary>
    Private _ZONAGEODESCR As String
    ''' <summary>
    ''' Código do Vendedor
    ''' </summary>
    Private _VENDEDOR As String
    ''' <summary>
    ''' Nome do Vendedor
    ''' </summary>
    Private _VENDEDORDESCR As String

    ''' <summary>
    ''' Tabela de Preços 
    ''' </summary>
    Private _TPPRECO As Integer
    ''' <summary>
    ''' Regra de vencimento
    ''' </summary>
    Private _REGVCT As String
    ''' <summary>
    ''' Plafond 
    ''' </summary>
    Private _PLAFOND As Decimal
    ''' <summary>
    ''' Modo de Pagamento 
    ''' </summary>
    Private _MODOPGT As String
    ''' <summary>
    ''' Modo de Expedição 
    ''' </summary>
    Private _EXPEDIR As String
    ''' <summary>
    ''' Grupo Empresa
    ''' </summary>
    Private _GRUPO_EMPRESA As String
    ''' <summary>
    ''' Desconto Cabeçalho (%)
    ''' </summary>
    Private _DESCCAB As Decimal
    ''' <summary>
    ''' Data de Alteração (Utilizar Byte Array)
    ''' </summary>
    Private _DTULTALTERACAO() As Byte

    ''' <summary>
    ''' Numero
    ''' </summary>
    Private _NUMERO As Integer
    ''' <summary>
    ''' Sufixo
    ''' </summary>
    Private _SUFCT As String

    ''' <summary>
    ''' Codigo declares no StringLength, so validation puts no limit on it. It and Numero are
    ''' separate serialized members, and nothing in this class keeps them in step.
    ''' </summary>
    <DataMember()>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    ''' <summary>
    ''' Numero is an Integer, so it reads 0 until something sets it.
    ''' </summary>
    <DataMember()>
    Public Property Numero As Integer
        Get
            Return _NUMERO
        End Get
        Set(value As Integer)
            _NUMERO = value
        End Set
    End Property

    ''' <summary>
    ''' StringLength(255) only describes the field. Assigning a longer string neither throws nor
    ''' truncates; the value is rejected only where DataAnnotations validation is run on the object.
    ''' </summary>
    <DataMember(), StringLength(255)>
    Public Property Nome As String
        Get
            Return _NOME
        End Get
        Set(value As String)
            _NOME = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property Morada As String
        Get
            Return _MORADA
        End Get
        Set(value As String)
            _MORADA = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property Localidade As String
        Get
            Return _LOCAL
        End Get
        Set(value As String)
            _LOCAL = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property CodigoPostal As String
        Get
            Return _CDPOSTAL
        End Get
        Set(value As String)
            _CDPOSTAL = value
        End Set
    End Property

    ''' <summary>
    ''' Telefone, Fax and TeleMovel share the same 15-character limit.
    ''' </summary>
    <DataMember(), StringLength(15)>
    Public Property Telefone As String
        Get
            Return _TELEF
        End Get
        Set(value As String)
            _TELEF = value
        End Set
    End Property
    <DataMember(), StringLength(15)>
    Public Property Fax As String
        Get
            Return _FAX
        End Get
        Set(value As String)
            _FAX = value
        End Set
    End Property
    ''' <summary>
    ''' TeleMovel reads and writes _TELEX, and it is serialized under the name TeleMovel, since a
    ''' DataMember without a Name takes the property name.
    ''' </summary>
    <DataMember(), StringLength(15)>
    Public Property TeleMovel As String
        Get
            Return _TELEX
        End Get
        Set(value As String)
            _TELEX = value
        End Set
    End Property


    <DataMember(), StringLength(20)>
    Public Property NumeroContribuinte As String
        Get
            Return _NCONTRIB
        End Get
        Set(value As String)
            _NCONTRIB = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property Observacoes As String
        Get
            Return _OBSERV
        End Get
        Set(value As String)
            _OBSERV = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property ObservacoesComplementares As String
        Get
            Return _OBS2
        End Get
        Set(value As String)
            _OBS2 = value
        End Set
    End Property

    ''' <summary>
    ''' Pais keeps a code of up to 5 characters and PaisDescr a separate description of up to 255.
    ''' This class never derives one from the other, and the same holds for ZonaGeografica and
    ''' Vendedor with their Descr properties.
    ''' </summary>
    <DataMember(), StringLength(5)>
    Public Property Pais As String
        Get
            Return _PAIS
        End Get
        Set(value As String)
            _PAIS = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property PaisDescr As String
        Get
            Return _PAISDESCR
        End Get
        Set(value As String)
            _PAISDESCR = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property Email As String
        Get
            Return _EMAIL
        End Get
        Set(value As String)
            _EMAIL = value
        End Set
    End Property

    ''' <summary>
    ''' The flag is stored as an Int16, but callers see a Boolean.
    ''' </summary>
    <DataMember()>
    Public Property Inactivo As Boolean
        Get
            ' The Int16 is converted to Boolean on return: 0 reads False and any nonzero value
            ' reads True, so a stored -1 comes back True.
            Return _INACTIVO
        End Get
        Set(value As Boolean)
            ' IIf returns an Object that is converted to Int16 on assignment. Setting True stores
            ' -1 and setting False stores 0.
            _INACTIVO = IIf(value, -1, 0)
        End Set
    End Property
    <DataMember(), StringLength(255)>
    Public Property Sitio As String
        Get
            Return _SITIO
        End Get
        Set(value As String)
            _SITIO = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property UserId As String
        Get
            Return _USERID
        End Get
        Set(value As String)
            _USERID = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property PassWord As String
        Get
            Return _PASSWORD
        End Get
        Set(value As String)
            _PASSWORD = value
        End Set
    End Property

    <DataMember(), StringLength(5)>
    Public Property ZonaGeografica As String
        Get
            Return _ZONAGEO
        End Get
        Set(value As String)
            _ZONAGEO = value
        End Set
    End Property

    <DataMember(), StringLength(255)>
    Public Property ZonaGeograficaDescr As String
        Get
            Return _ZONAGEODESCR
        End Get
        Set(value As String)
            _ZONAGEODESCR = value
        End Set
    End Property


    <DataMember(), StringLength(25)>
    Public Property Vendedor As String
        Get
            Return _VENDEDOR
        End Get
        Set(value As String)
            _VENDEDOR = value
        End Set
    End Property

    <DataMember(), StringLength(25)>
    Public Property VendedorDescr As String
        Get
            Return _VENDEDORDESCR
        End Get
        Set(value As String)
            _VENDEDORDESCR = value
        End Set
    End Property

    ''' <summary>
    ''' LinhaPrecos is backed by _TPPRECO and reads 0 until it is set.
    ''' </summary>
    <DataMember()>
    Public Property LinhaPrecos As Integer
        Get
            Return _TPPRECO
        End Get
        Set(value As Integer)
            _TPPRECO = value
        End Set
    End Property

    <DataMember(), StringLength(5)>
    Public Property RegraVencimento As String
        Get
            Return _REGVCT
        End Get
        Set(value As String)
            _REGVCT = value
        End Set
    End Property

    ''' <summary>
    ''' The field is a Decimal but the property is a Double. Each read converts Decimal to Double,
    ''' and each write converts the Double back. Writing NaN, an infinity or a magnitude beyond the
    ''' Decimal range raises an OverflowException in the setter.
    ''' </summary>
    <DataMember()>
    Public Property Plafond As Double
        Get
            Return _PLAFOND
        End Get
        Set(value As Double)
            _PLAFOND = value
        End Set
    End Property

    <DataMember(), StringLength(5)>
    Public Property ModoPagamento As String
        Get
            Return _MODOPGT
        End Get
        Set(value As String)
            _MODOPGT = value
        End Set
    End Property

    <DataMember(), StringLength(5)>
    Public Property ModoExpedicao() As String
        Get
            Return _EXPEDIR
        End Get
        Set(value As String)
            _EXPEDIR = value
        End Set
    End Property

    <DataMember(), StringLength(5)>
    Public Property Grupo As String
        Get
            Return _GRUPO_EMPRESA
        End Get
        Set(value As String)
            _GRUPO_EMPRESA = value
        End Set
    End Property

    ''' <summary>
    ''' Same Double-to-Decimal path as Plafond, with the same overflow on NaN, infinities or huge
    ''' values. No range is declared, so values above 100 or below 0 are accepted here.
    ''' </summary>
    <DataMember()>
    Public Property DescontoCabecalho As Double
        Get
            Return _DESCCAB
        End Get
        Set(value As Double)
            _DESCCAB = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the same array instance that the field holds. Changing its bytes
    ''' changes this object, and the setter keeps the caller's array rather than a copy.
    ''' </summary>
    <DataMember()>
    Public Property DataUltAlteracao() As Byte()
        Get
            Return _DTULTALTERACAO
        End Get
        Set(value As Byte())
            _DTULTALTERACAO = value
        End Set
    End Property

    ''' <summary>
    ''' The SbsResult constructor runs first, so a new customer starts with the base status values,
    ''' while its own strings are Nothing and its numbers 0. Deserialization does not call
    ''' constructors, so any member missing from the payload stays at its type default.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' SufixoCtb declares no StringLength. Its place after the constructor does not matter, because
    ''' with no Order set the members are serialized alphabetically.
    ''' </summary>
    <DataMember()>
    Public Property SufixoCtb As String
        Get
            Return _SUFCT
        End Get
        Set(value As String)
            _SUFCT = value
        End Set
    End Property


End Class
