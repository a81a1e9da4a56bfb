Imports System.Runtime.Serialization

''' <summary>
''' A row of a customer's account statement: an opening balance of a portfolio or one document.
''' SaldoDebitoCredito is "D", "C" or "".
''' </summary>
<DataContract()>
Public Class SbsClienteExtratoConta
    Inherits SbsResult

    ''' <summary>
    ''' Each property below reads and writes its own field with no check, so a row holds whatever
    ''' was assigned to it. The DataMember attributes give no Order, so DataContractSerializer
    ''' writes these members alphabetically by property name, not in declaration order.
    ''' </summary>
    Private m_CarteiraCodigo As Integer
    Private m_CarteiraDescricao As String
    Private m_TipoNumSerieFormatado As String
    ''' <summary>
    ''' ValorDebito, ValorCredito, Desconto and Saldo are stored independently. Nothing here
    ''' computes Saldo from the others, so changing one does not update the rest.
    ''' </summary>
    Private m_ValorDebito As Double
    Private m_ValorCredito As Double
    Private m_Desconto As Double
    Private m_Saldo As Double
    Private m_SaldoDebitoCredito As String
    Private m_Numero As Integer
    Private m_DataDocumento As String
    Private m_DocumentoDescricao As String
    Private m_Serie As String
    Private m_TipoDocumento As String
    Private m_VossoNumero As String

    <DataMember()>
    Public Property CarteiraCodigo As Integer
        Set(value As Integer)
            m_CarteiraCodigo = value
        End Set
        Get
            Return m_CarteiraCodigo
        End Get
    End Property

    <DataMember()>
    Public Property CarteiraDescricao As String
        Set(value As String)
            m_CarteiraDescricao = value
        End Set
        Get
            Return m_CarteiraDescricao
        End Get
    End Property

    ''' <summary>
    ''' TipoNumSerieFormatado is stored as given and is not derived from TipoDocumento, Serie and
    ''' Numero.
    ''' </summary>
    <DataMember()>
    Public Property TipoNumSerieFormatado As String
        Set(value As String)
            m_TipoNumSerieFormatado = value
        End Set
        Get
            Return m_TipoNumSerieFormatado
        End Get
    End Property

    <DataMember()>
    Public Property ValorDebito As Double
        Set(value As Double)
            m_ValorDebito = value
        End Set
        Get
            Return m_ValorDebito
        End Get
    End Property

    <DataMember()>
    Public Property ValorCredito As Double
        Set(value As Double)
            m_ValorCredito = value
        End Set
        Get
            Return m_ValorCredito
        End Get
    End Property

    <DataMember()>
    Public Property Desconto As Double
        Set(value As Double)
            m_Desconto = value
        End Set
        Get
            Return m_Desconto
        End Get
    End Property

    <DataMember()>
    Public Property Saldo As Double
        Set(value As Double)
            m_Saldo = value
        End Set
        Get
            Return m_Saldo
        End Get
    End Property

    ''' <summary>
    ''' Nothing here limits the value to "D", "C" or ""; the setter stores any string or Nothing.
    ''' </summary>
    <DataMember()>
    Public Property SaldoDebitoCredito As String
        Set(value As String)
            m_SaldoDebitoCredito = value
        End Set
        Get
            Return m_SaldoDebitoCredito
        End Get
    End Property

    ''' <summary>
    ''' Numero is 0 until it is set. A received message without it also leaves 0, since
    ''' DataContractSerializer creates the object without running a constructor.
    ''' </summary>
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
    ''' DataDocumento is text and is never parsed here. A Nothing string is serialized as a nil
    ''' element rather than left out, because EmitDefaultValue keeps its default of True.
    ''' </summary>
    <DataMember()>
    Public Property DataDocumento As String
        Set(value As String)
            m_DataDocumento = value
        End Set
        Get
            Return m_DataDocumento
        End Get
    End Property

    <DataMember()>
    Public Property DocumentoDescricao As String
        Set(value As String)
            m_DocumentoDescricao = value
        End Set
        Get
            Return m_DocumentoDescricao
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

    <DataMember()>
    Public Property TipoDocumento As String
        Set(value As String)
            m_TipoDocumento = value
        End Set
        Get
            Return m_TipoDocumento
        End Get
    End Property

    ''' <summary>
    ''' VossoNumero is kept as text, so any characters, leading zeros included, pass through
    ''' unchanged.
    ''' </summary>
    <DataMember()>
    Public Property VossoNumero As String
        Set(value As String)
            m_VossoNumero = value
        End Set
        Get
            Return m_VossoNumero
        End Get
    End Property

End Class
