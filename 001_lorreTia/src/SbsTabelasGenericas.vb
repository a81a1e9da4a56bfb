' Defines small lookup entities, each paired with the status inherited from SbsResult: a free
' table, shipping modes, payment means, addresses and address types. Every property is a plain
' pass-through to one private field and is marked DataMember. The serializer therefore emits the
' property names, in alphabetical order within each class, after the base members. The
' StringLength values are declared limits, checked only when DataAnnotations validation runs on an
' object; the setters store any length.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations

'''<summary>
''' Classe de Tabela Livre
''' </summary>
<DataContract()>
Public Class SbsTabelaLivre
    Inherits SbsResult
    ''' <summary>
    ''' Chave da tabela livre
    ''' </summary>
    Private _CHAVE As String
    ''' <summary>
    ''' Descrição da tabela livre
    ''' </summary>
    Private _DESCR As String

    ''' <summary>
    ''' Chave allows 4 characters and Descricao 50. A longer key is stored anyway and is caught only
    ''' by validation.
    ''' </summary>
    <DataMember(), StringLength(4)>
    Public Property Chave As String
        Get
            Return _CHAVE
        End Get
        Set(ByVal value As String)
            _CHAVE = value
        End Set
    End Property

    <DataMember(), StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCR
        End Get
        Set(ByVal value As String)
            _DESCR = value
        End Set
    End Property
End Class
''' <summary>
''' Classe de tabela de modos de expedição
''' </summary>
<DataContract()>
Public Class SbsModosExpedicao
    Inherits SbsResult
    ''' <summary>
    ''' Codigo 
    ''' </summary>
    Private _CODIGO As String
    ''' <summary>
    ''' Descrição do modo de espedicao 
    ''' </summary>
    Private _DESCR As String

    ''' <summary>
    ''' The shipping mode code is limited to 3 characters, and its description to 50.
    ''' </summary>
    <DataMember(), StringLength(3)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(ByVal value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember(), StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCR
        End Get
        Set(ByVal value As String)
            _DESCR = value
        End Set
    End Property
End Class

''' <summary>
''' Besides a code and a description, this class carries four print-model names and several Integer
''' and String settings. Each is exposed one-to-one through a property.
''' </summary>
<DataContract()>
Public Class SbsMeiosPagamento
    Inherits SbsResult
    ''' <summary>
    ''' Codigo 
    ''' </summary>
    Private _CODIGO As String
    ''' <summary>
    ''' Descrição do meio de pagamento 
    ''' </summary>
    Private _DESCR As String

    ''' <summary>
    ''' These four fields back ModeloImpressao1 to ModeloImpressao4, each declared up to 20
    ''' characters. Nothing here requires them to be filled in order.
    ''' </summary>
    Private _FMTIMP1 As String
    Private _FMTIMP2 As String
    Private _FMTIMP3 As String
    Private _FMTIMP4 As String
    ''' <summary>
    ''' The Integer settings from here on are stored exactly as given, with no declared range, and
    ''' read 0 until they are set.
    ''' </summary>
    Private _CONTVLR As Integer
    Private _DESPBNC As Integer
    Private _JUROS As Integer
    Private _LANCBNC As Integer
    Private _BNCDEST As Integer
    ''' <summary>
    ''' _DOCBAN backs DocBancarioClientes and _DOCBAF backs DocBancarioFornecedores. Neither
    ''' declares a StringLength.
    ''' </summary>
    Private _DOCBAN As String
    Private _DOCBAF As String
    Private _LISTANEGRA As Integer
    Private _TIPOSAFT As Integer

    <DataMember(), StringLength(3)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(ByVal value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember(), StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCR
        End Get
        Set(ByVal value As String)
            _DESCR = value
        End Set
    End Property

    <DataMember(), StringLength(20)>
    Public Property ModeloImpressao1 As String
        Get
            Return _FMTIMP1
        End Get
        Set(value As String)
            _FMTIMP1 = value
        End Set
    End Property

    <DataMember(), StringLength(20)>
    Public Property ModeloImpressao2 As String
        Get
            Return _FMTIMP2
        End Get
        Set(value As String)
            _FMTIMP2 = value
        End Set
    End Property

    <DataMember(), StringLength(20)>
    Public Property ModeloImpressao3 As String
        Get
            Return _FMTIMP3
        End Get
        Set(value As String)
            _FMTIMP3 = value
        End Set
    End Property

    <DataMember(), StringLength(20)>
    Public Property ModeloImpressao4 As String
        Get
            Return _FMTIMP4
        End Get
        Set(value As String)
            _FMTIMP4 = value
        End Set
    End Property

    <DataMember()>
    Public Property Contravalor As Integer
        Get
            Return _CONTVLR
        End Get
        Set(value As Integer)
            _CONTVLR = value
        End Set
    End Property

    <DataMember()>
    Public Property DespesasBancarias As Integer
        Get
            Return _DESPBNC
        End Get
        Set(value As Integer)
            _DESPBNC = value
        End Set
    End Property

    <DataMember()>
    Public Property Juros As Integer
        Get
            Return _JUROS
        End Get
        Set(value As Integer)
            _JUROS = value
        End Set
    End Property

    <DataMember()>
    Public Property TipoLancamento As Integer
        Get
            Return _LANCBNC
        End Get
        Set(value As Integer)
            _LANCBNC = value
        End Set
    End Property

    <DataMember()>
    Public Property BancoDestino As Integer
        Get
            Return _BNCDEST
        End Get
        Set(value As Integer)
            _BNCDEST = value
        End Set
    End Property

    <DataMember()>
    Public Property DocBancarioClientes As String
        Get
            Return _DOCBAN
        End Get
        Set(value As String)
            _DOCBAN = value
        End Set
    End Property

    <DataMember()>
    Public Property DocBancarioFornecedores As String
        Get
            Return _DOCBAF
        End Get
        Set(value As String)
            _DOCBAF = value
        End Set
    End Property

    ''' <summary>
    ''' TipoSAFT appears before ListaNegra in the source, but the serializer still orders them
    ''' alphabetically, since no Order is given.
    ''' </summary>
    <DataMember()>
    Public Property TipoSAFT As Integer
        Get
            Return _TIPOSAFT
        End Get
        Set(value As Integer)
            _TIPOSAFT = value
        End Set
    End Property

    <DataMember()>
    Public Property ListaNegra As Integer
        Get
            Return _LISTANEGRA
        End Get
        Set(value As Integer)
            _LISTANEGRA = value
        End Set
    End Property
End Class

''' <summary>
''' Classe de Moradas
''' </summary>
<DataContract()>
Public Class SbsMoradas
    Inherits SbsResult
    ''' <summary>
    ''' Tipo do terceiro a que a morada pertence 
    ''' </summary>
    Private _TPTERC As Integer
    ''' <summary>
    ''' Código do terceiro a que a morada pertence 
    ''' </summary>
    Private _TERCEIRO As String
    ''' <summary>
    ''' Tipo de Morada
    ''' </summary>
    Private _TPMORADA As String
    ''' <summary>
    ''' Contacto 
    ''' </summary>
    Private _CONTACTO As String
    ''' <summary>
    ''' Morada 
    ''' </summary>
    Private _MORADA As String
    ''' <summary>
    ''' Localidade 
    ''' </summary>
    Private _LOCAL As String
    ''' <summary>
    ''' Código Postal 
    ''' </summary>
    Private _CDPOSTAL As String
    ''' <summary>
    ''' Telefone 
    ''' </summary>
    Private _TELEF As String
    ''' <summary>
    ''' Fax 
    ''' </summary>
    Private _FAX As String
    ''' <summary>
    ''' Telex 
    ''' </summary>
    Private _TELEX As String
    ''' <summary>
    ''' Pais 
    ''' </summary>
    Private _PAÍS As String
    ''' <summary>
    ''' Descrição 
    ''' </summary>
    Private _DESCR As String
    ''' <summary>
    ''' Código Morada 
    ''' </summary>
    Private _CDMORADA As String
    ''' <summary>
    ''' Código EAN 
    ''' </summary>
    Private _CODEAN As String
    ''' <summary>
    ''' 2a. Morada
    ''' </summary>
    Private _MORADA2 As String

    ''' <summary>
    ''' TipoTerceiro and Terceiro together name the owner of the address. The class does not check
    ''' that the pair refers to anything.
    ''' </summary>
    <DataMember()>
    Public Property TipoTerceiro As Integer
        Get
            Return _TPTERC
        End Get
        Set(value As Integer)
            _TPTERC = value
        End Set
    End Property

    <DataMember(), StringLength(15)>
    Public Property Terceiro As String
        Get
            Return _TERCEIRO
        End Get
        Set(value As String)
            _TERCEIRO = value
        End Set
    End Property

    ''' <summary>
    ''' TipoMorada has the same 3-character limit as SbsTipoMorada.Codigo.
    ''' </summary>
    <DataMember(), StringLength(3)>
    Public Property TipoMorada As String
        Get
            Return _TPMORADA
        End Get
        Set(value As String)
            _TPMORADA = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Contato over the field _CONTACTO, and the serialized member uses the
    ''' property spelling.
    ''' </summary>
    <DataMember(), StringLength(25)>
    Public Property Contato As String
        Get
            Return _CONTACTO
        End Get
        Set(value As String)
            _CONTACTO = value
        End Set
    End Property


    <DataMember(), StringLength(50)>
    Public Property Morada As String
        Get
            Return _MORADA
        End Get
        Set(value As String)
            _MORADA = value
        End Set
    End Property


    <DataMember(), StringLength(35)>
    Public Property Localidade As String
        Get
            Return _LOCAL
        End Get
        Set(value As String)
            _LOCAL = value
        End Set
    End Property

    ''' <summary>
    ''' CodPostal allows 8 characters, while the Morada and Localidade limits here are 50 and 35. A
    ''' value that passes SbsCliente's 255-character checks can therefore fail validation as an
    ''' address.
    ''' </summary>
    <DataMember(), StringLength(8)>
    Public Property CodPostal As String
        Get
            Return _CDPOSTAL
        End Get
        Set(value As String)
            _CDPOSTAL = value
        End Set
    End Property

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

    <DataMember(), StringLength(15)>
    Public Property Telex As String
        Get
            Return _TELEX
        End Get
        Set(value As String)
            _TELEX = value
        End Set
    End Property

    ''' <summary>
    ''' Pais reads and writes the accented field _PAÍS and is limited to 3 characters.
    ''' </summary>
    <DataMember(), StringLength(3)>
    Public Property Pais As String
        Get
            Return _PAÍS
        End Get
        Set(value As String)
            _PAÍS = value
        End Set
    End Property

    <DataMember(), StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCR
        End Get
        Set(value As String)
            _DESCR = value
        End Set
    End Property

    ''' <summary>
    ''' CodigoMorada is a separate member from TipoMorada, though both are limited to 3 characters.
    ''' </summary>
    <DataMember(), StringLength(3)>
    Public Property CodigoMorada As String
        Get
            Return _CDMORADA
        End Get
        Set(value As String)
            _CDMORADA = value
        End Set
    End Property

    <DataMember(), StringLength(20)>
    Public Property CodigoEAN As String
        Get
            Return _CODEAN
        End Get
        Set(value As String)
            _CODEAN = value
        End Set
    End Property

    ''' <summary>
    ''' Morada2 has the same 50-character limit as Morada.
    ''' </summary>
    <DataMember(), StringLength(50)>
    Public Property Morada2 As String
        Get
            Return _MORADA2
        End Get
        Set(value As String)
            _MORADA2 = value
        End Set
    End Property

End Class

''' <summary>
''' Classe dos Tipos de Moradas
''' </summary>
<DataContract()>
Public Class SbsTipoMorada
    Inherits SbsResult
    ''' <summary>
    ''' _DESCRICA backs Descricao. Both fields are Nothing until set.
    ''' </summary>
    Private _CODIGO As String
    Private _DESCRICA As String

    <DataMember(), StringLength(3)>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(ByVal value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember(), StringLength(50)>
    Public Property Descricao As String
        Get
            Return _DESCRICA
        End Get
        Set(ByVal value As String)
            _DESCRICA = value
        End Set
    End Property
End Class
