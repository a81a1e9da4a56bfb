Imports System.Runtime.Serialization

''' <summary>
''' The header of an order to manufacture. Dates are text.
''' </summary>
<DataContract()>
Public Class SbsDocumentoParaFabricoCab
    Inherits SbsResult

    ''' <summary>
    ''' The fields are plain backing fields with no validation. Only the DataMember properties are
    ''' serialized, so the property names, not these field names, form the wire contract.
    ''' </summary>
    Private m_Cliente As String
    ''' <summary>
    ''' The three dates are kept as text in whatever form they are given. Nothing here keeps
    ''' DataAlteracao at or after DataCriacao.
    ''' </summary>
    Private m_DataAlteracao As String
    Private m_DataCriacao As String
    Private m_DataEncomenda As String
    ''' <summary>
    ''' NumeroEncomenda is a String, unlike the Integer numbers of the other types here, so leading
    ''' zeros and letters survive.
    ''' </summary>
    Private m_NumeroEncomenda As String
    Private m_RefCliente As String
    ''' <summary>
    ''' TipoEncomenda is a bare Integer. No set of allowed codes is checked, and when unset it reads
    ''' 0.
    ''' </summary>
    Private m_TipoEncomenda As Integer
    ''' <summary>
    ''' Anulado defaults to False, so a received message without it reads as Anulado False.
    ''' </summary>
    Private m_Anulado As Boolean

    <DataMember()>
    Public Property Cliente As String
        Set(value As String)
            m_Cliente = value
        End Set
        Get
            Return m_Cliente
        End Get
    End Property

    <DataMember()>
    Public Property DataAlteracao As String
        Set(value As String)
            m_DataAlteracao = value
        End Set
        Get
            Return m_DataAlteracao
        End Get
    End Property

    <DataMember()>
    Public Property DataCriacao As String
        Set(value As String)
            m_DataCriacao = value
        End Set
        Get
            Return m_DataCriacao
        End Get
    End Property

    <DataMember()>
    Public Property DataEncomenda As String
        Set(value As String)
            m_DataEncomenda = value
        End Set
        Get
            Return m_DataEncomenda
        End Get
    End Property

    <DataMember()>
    Public Property NumeroEncomenda As String
        Set(value As String)
            m_NumeroEncomenda = value
        End Set
        Get
            Return m_NumeroEncomenda
        End Get
    End Property

    <DataMember()>
    Public Property RefCliente As String
        Set(value As String)
            m_RefCliente = value
        End Set
        Get
            Return m_RefCliente
        End Get
    End Property

    <DataMember()>
    Public Property TipoEncomenda As Integer
        Set(value As Integer)
            m_TipoEncomenda = value
        End Set
        Get
            Return m_TipoEncomenda
        End Get
    End Property

    <DataMember()>
    Public Property Anulado As Boolean
        Set(value As Boolean)
            m_Anulado = value
        End Set
        Get
            Return m_Anulado
        End Get
    End Property

End Class
