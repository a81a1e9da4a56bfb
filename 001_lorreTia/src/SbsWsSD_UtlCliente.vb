' Data contracts for fetching one customer record: SbsUtlClienteInput carries the customer code,
' and SbsUtlClienteOutput, which extends SbsResult, returns a single SbsUtlCliente. SbsUtlCliente
' is a flat set of properties, each backed by its own private field, with plain accessors except
' for the Inactivo flag and the Decimal-backed amounts. Every property is a DataMember with no
' explicit Name or Order, so the property name is the wire name and members are written in
' alphabetical order. The StringLength limits are DataAnnotations metadata and take effect only
' when something runs validation over the object.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization


''' <summary>
''' The contract namespace is derived from the CLR namespace lorreTia, so moving these classes to
''' another namespace changes the contract clients see.
''' </summary>
<DataContract()> Public Class SbsUtlClienteInput
    <DataMember()> Public Property CodCliente As String
End Class

<DataContract()> Public Class SbsUtlClienteOutput
    Inherits SbsResult
    ''' <summary>
    ''' The New initializer runs only when the object is built in code; DataContractSerializer
    ''' creates instances without running constructors, so a deserialized reply lacking this element
    ''' leaves Cliente as Nothing.
    ''' </summary>
    <DataMember()> Public Property Cliente As New SbsUtlCliente
End Class

''' <summary>
''' Renaming a property renames its serialized element, and because no Order is given it can also
''' move it in the serialized sequence; clients bound to the old name stop receiving the value.
''' </summary>
<DataContract()> Public Class SbsUtlCliente
    Private _CODIGO As String
    <DataMember()> Public Property Codigo() As String
        Get
            Return _CODIGO
        End Get
        Set(ByVal value As String)
            _CODIGO = value
        End Set
    End Property

    Private _NUMERO As Integer
    <DataMember()> Public Property Numero() As Integer
        Get
            Return _NUMERO
        End Get
        Set(ByVal value As Integer)
            _NUMERO = value
        End Set
    End Property

    Private _NOME As String
    ''' <summary>
    ''' StringLength is not checked on assignment: a 300-character Nome is stored and serialized as
    ''' is unless a caller runs Validator over the object and rejects it.
    ''' </summary>
    <DataMember()> <StringLength(255)>
    Public Property Nome() As String
        Get
            Return _NOME
        End Get
        Set(ByVal value As String)
            _NOME = value
        End Set
    End Property

    Private _MORADA As String
    <DataMember()> <StringLength(255)>
    Public Property Morada() As String
        Get
            Return _MORADA
        End Get
        Set(ByVal value As String)
            _MORADA = value
        End Set
    End Property

    Private _LOCAL As String
    <DataMember()> <StringLength(255)>
    Public Property Localidade() As String
        Get
            Return _LOCAL
        End Get
        Set(ByVal value As String)
            _LOCAL = value
        End Set
    End Property

    Private _CDPOSTAL As String
    <DataMember()> <StringLength(255)>
    Public Property CodigoPostal() As String
        Get
            Return _CDPOSTAL
        End Get
        Set(ByVal value As String)
            _CDPOSTAL = value
        End Set
    End Property

    Private _TELEF As String
    <DataMember()> <StringLength(15)>
    Public Property Telefone() As String
        Get
            Return _TELEF
        End Get
        Set(ByVal value As String)
            _TELEF = value
        End Set
    End Property

    Private _FAX As String
    <DataMember()> <StringLength(15)>
    Public Property Fax() As String
        Get
            Return _FAX
        End Get
        Set(ByVal value As String)
            _FAX = value
        End Set
    End Property

    Private _TELEX As String
    <DataMember()> <StringLength(15)>
    Public Property TeleMovel() As String
        Get
            Return _TELEX
        End Get
        Set(ByVal value As String)
            _TELEX = value
        End Set
    End Property

    Private _NCONTRIB As String
    <DataMember()> <StringLength(20)>
    Public Property NumeroContribuinte() As String
        Get
            Return _NCONTRIB
        End Get
        Set(ByVal value As String)
            _NCONTRIB = value
        End Set
    End Property

    Private _OBSERV As String
    <DataMember()> <StringLength(255)>
    Public Property Observacoes() As String
        Get
            Return _OBSERV
        End Get
        Set(ByVal value As String)
            _OBSERV = value
        End Set
    End Property

    Private _OBS2 As String
    <DataMember()> <StringLength(255)>
    Public Property ObservacoesComplementares() As String
        Get
            Return _OBS2
        End Get
        Set(ByVal value As String)
            _OBS2 = value
        End Set
    End Property

    Private _PAIS As String
    ''' <summary>
    ''' Pais holds a code of at most 5 characters while PaisDescr carries its text; the two are set
    ''' independently and nothing here keeps them in agreement.
    ''' </summary>
    <DataMember()> <StringLength(5)>
    Public Property Pais() As String
        Get
            Return _PAIS
        End Get
        Set(ByVal value As String)
            _PAIS = value
        End Set
    End Property

    Private _PAISDESCR As String
    <DataMember()> <StringLength(255)>
    Public Property PaisDescr() As String
        Get
            Return _PAISDESCR
        End Get
        Set(ByVal value As String)
            _PAISDESCR = value
        End Set
    End Property

    Private _EMAIL As String
    <DataMember()> <StringLength(255)>
    Public Property Email() As String
        Get
            Return _EMAIL
        End Get
        Set(ByVal value As String)
            _EMAIL = value
        End Set
    End Property


    ''' <summary>
    ''' The flag is stored as Int16, with -1 for true and 0 for false, while the contract exposes a
    ''' Boolean.
    ''' </summary>
    Private _INACTIVO As Int16
    <DataMember()> Public Property Inactivo() As Boolean
        Get
            ' The Int16 converts implicitly to Boolean: any non-zero value, not only -1, reads
            ' back as True, and 0 reads as False.
            Return _INACTIVO
        End Get
        Set(ByVal value As Boolean)
            ' IIf returns Object, so the chosen -1 or 0 is converted to Int16 at run time; setting
            ' True stores -1, and the getter then returns True.
            _INACTIVO = IIf(value, -1, 0)
        End Set
    End Property

    Private _SITIO As String
    <DataMember()> <StringLength(255)>
    Public Property Sitio() As String
        Get
            Return _SITIO
        End Get
        Set(ByVal value As String)
            _SITIO = value
        End Set
    End Property

    Private _USERID As String
    <DataMember()> <StringLength(255)>
    Public Property UserId() As String
        Get
            Return _USERID
        End Get
        Set(ByVal value As String)
            _USERID = value
        End Set
    End Property

    Private _PASSWORD As String
    <DataMember()> <StringLength(255)>
    Public Property PassWord() As String
        Get
            Return _PASSWORD
        End Get
        Set(ByVal value As String)
            _PASSWORD = value
        End Set
    End Property

    Private _ZONAGEO As String
    <DataMember()> <StringLength(5)>
    Public Property ZonaGeografica() As String
        Get
            Return _ZONAGEO
        End Get
        Set(ByVal value As String)
            _ZONAGEO = value
        End Set
    End Property

    Private _ZONAGEODESCR As String
    <DataMember()> <StringLength(255)>
    Public Property ZonaGeograficaDescr() As String
        Get
            Return _ZONAGEODESCR
        End Get
        Set(ByVal value As String)
            _ZONAGEODESCR = value
        End Set
    End Property

    Private _VENDEDOR As String
    <DataMember()> <StringLength(25)>
    Public Property Vendedor() As String
        Get
            Return _VENDEDOR
        End Get
        Set(ByVal value As String)
            _VENDEDOR = value
        End Set
    End Property

    Private _VENDEDORDESCR As String
    ''' <summary>
    ''' VendedorDescr has the same 25-character limit as the Vendedor code, unlike the other
    ''' description members, which allow 255.
    ''' </summary>
    <DataMember()> <StringLength(25)>
    Public Property VendedorDescr() As String
        Get
            Return _VENDEDORDESCR
        End Get
        Set(ByVal value As String)
            _VENDEDORDESCR = value
        End Set
    End Property

    Private _TPPRECO As Integer
    <DataMember()> Public Property LinhaPrecos() As Integer
        Get
            Return _TPPRECO
        End Get
        Set(ByVal value As Integer)
            _TPPRECO = value
        End Set
    End Property

    Private _REGVCT As String
    <DataMember()> <StringLength(5)>
    Public Property RegraVencimento() As String
        Get
            Return _REGVCT
        End Get
        Set(ByVal value As String)
            _REGVCT = value
        End Set
    End Property

    ''' <summary>
    ''' The amount is kept as Decimal but exposed as Double, so every set and get converts between
    ''' the two types.
    ''' </summary>
    Private _PLAFOND As Decimal
    <DataMember()> Public Property Plafond() As Double
        Get
            Return _PLAFOND
        End Get
        Set(ByVal value As Double)
            ' Converting a Double to Decimal throws OverflowException for NaN, infinities or
            ' magnitudes beyond Decimal's range of about 7.9E28; a value such as 1500.25
            ' round-trips unchanged.
            _PLAFOND = value
        End Set
    End Property

    Private _MODOPGT As String
    <DataMember()> <StringLength(5)>
    Public Property ModoPagamento() As String
        Get
            Return _MODOPGT
        End Get
        Set(ByVal value As String)
            _MODOPGT = value
        End Set
    End Property

    Private _EXPEDIR As String
    <DataMember()> <StringLength(5)>
    Public Property ModoExpedicao() As String
        Get
            Return _EXPEDIR
        End Get
        Set(ByVal value As String)
            _EXPEDIR = value
        End Set
    End Property

    Private _GRUPO_EMPRESA As String
    <DataMember()> <StringLength(5)>
    Public Property Grupo() As String
        Get
            Return _GRUPO_EMPRESA
        End Get
        Set(value As String)
            _GRUPO_EMPRESA = value
        End Set
    End Property

    ''' <summary>
    ''' Same Decimal storage behind a Double property as Plafond, with the same conversions and
    ''' overflow behaviour on set.
    ''' </summary>
    Private _DESCCAB As Decimal
    <DataMember()> Public Property DescontoCabecalho() As Double
        Get
            Return _DESCCAB
        End Get
        Set(ByVal value As Double)
            _DESCCAB = value
        End Set
    End Property

    Private _DESCCOMP As String
    ''' <summary>
    ''' Unlike DescontoCabecalho, this discount is a free String; no format is checked or parsed
    ''' here.
    ''' </summary>
    <DataMember()> Public Property DescontoComposto() As String
        Get
            Return _DESCCOMP
        End Get
        Set(ByVal value As String)
            _DESCCOMP = value
        End Set
    End Property

    Private _DTULTALTERACAO As Byte()
    ''' <summary>
    ''' The setter stores the array reference it is given and the getter returns that same
    ''' reference, so changing the array's bytes after assignment changes what this object later
    ''' serializes.
    ''' </summary>
    <DataMember()> Public Property DataUltAlteracao() As Byte()
        Get
            Return _DTULTALTERACAO
        End Get
        Set(ByVal value As Byte())
            _DTULTALTERACAO = value
        End Set
    End Property

End Class
