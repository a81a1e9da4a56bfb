Imports System.Runtime.Serialization

''' <summary>
''' A pending document of a customer's statement. Dates are text.
''' </summary>
<DataContract()>
Public Class SbsClienteExtratoPendentes
    Inherits SbsResult

    ''' <summary>
    ''' Each property below is a bare get/set over its field. Only the DataMember properties are
    ''' serialized, under the property name, so renaming one breaks any client that uses the old
    ''' name.
    ''' </summary>
    Private m_CarteiraCodigo As Integer
    Private m_CarteiraDescricao As String
    Private m_DataDocumento As String
    ''' <summary>
    ''' The three dates are stored exactly as given. No format is checked, and no order is enforced
    ''' among the document, due and payment dates.
    ''' </summary>
    Private m_DataPagamento As String
    Private m_DataVencimento As String
    ''' <summary>
    ''' Numero and CarteiraCodigo read 0 both when never set and when a received message lacks them.
    ''' </summary>
    Private m_Numero As Integer
    ''' <summary>
    ''' NumSerieFormatado is kept as given, not built from Serie and Numero.
    ''' </summary>
    Private m_NumSerieFormatado As String
    Private m_Serie As String
    Private m_TipoDocumento As String
    ''' <summary>
    ''' ValorPendente is not computed from ValorDocumento or from any payment here. Both are stored
    ''' independently, so ValorPendente reads 0 only if it was set to 0 or never set.
    ''' </summary>
    Private m_ValorDocumento As Double
    Private m_ValorPendente As Double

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
    Public Property DataPagamento As String
        Set(value As String)
            m_DataPagamento = value
        End Set
        Get
            Return m_DataPagamento
        End Get
    End Property

    <DataMember()>
    Public Property DataVencimento As String
        Set(value As String)
            m_DataVencimento = value
        End Set
        Get
            Return m_DataVencimento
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

    <DataMember()>
    Public Property NumSerieFormatado As String
        Set(value As String)
            m_NumSerieFormatado = value
        End Set
        Get
            Return m_NumSerieFormatado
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

    <DataMember()>
    Public Property ValorDocumento As Double
        Set(value As Double)
            m_ValorDocumento = value
        End Set
        Get
            Return m_ValorDocumento
        End Get
    End Property

    <DataMember()>
    Public Property ValorPendente As Double
        Set(value As Double)
            m_ValorPendente = value
        End Set
        Get
            Return m_ValorPendente
        End Get
    End Property

End Class
