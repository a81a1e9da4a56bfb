Imports System.Runtime.Serialization

''' <summary>
''' A batch (lot) line of a document. LinhaComercial is the number of the document line the lot
''' belongs to; DataValidade is text in yyyyMMdd form.
''' </summary>
<DataContract()>
Public Class SbsDocumentoComercialLoteLin
    Inherits SbsResult

    ''' <summary>
    ''' Each property stores what it is given with no check, and only the DataMember properties take
    ''' part in serialization. Derived types such as SbsDocumentoComercialLoteLinExt inherit these
    ''' members, and the serializer writes them before the derived type's own members.
    ''' </summary>
    Private m_CodigoLote As String
    Private m_Artigo As String
    Private m_VossoLote As String
    Private m_Armazem As String
    Private m_DataEntrada As String
    ''' <summary>
    ''' The setter does not check the yyyyMMdd form, so any text or Nothing is stored here. Code
    ''' that parses this value has to handle other input.
    ''' </summary>
    Private m_DataValidade As String
    Private m_Fornecedor As String
    ''' <summary>
    ''' Quantidade is a Double, so fractional lot quantities are kept; its sign is not checked here.
    ''' </summary>
    Private m_Quantidade As Double
    ''' <summary>
    ''' The link to the document line is this number alone. No reference to a line object is held,
    ''' and an unset value reads 0.
    ''' </summary>
    Private m_LinhaComercial As Integer

    <DataMember()>
    Public Property CodigoLote As String
        Set(value As String)
            m_CodigoLote = value
        End Set
        Get
            Return m_CodigoLote
        End Get
    End Property

    <DataMember()>
    Public Property Artigo As String
        Set(value As String)
            m_Artigo = value
        End Set
        Get
            Return m_Artigo
        End Get
    End Property

    <DataMember()>
    Public Property VossoLote As String
        Set(value As String)
            m_VossoLote = value
        End Set
        Get
            Return m_VossoLote
        End Get
    End Property

    <DataMember()>
    Public Property Armazem As String
        Set(value As String)
            m_Armazem = value
        End Set
        Get
            Return m_Armazem
        End Get
    End Property

    ''' <summary>
    ''' DataEntrada is text too; no form is stated or checked for it.
    ''' </summary>
    <DataMember()>
    Public Property DataEntrada As String
        Set(value As String)
            m_DataEntrada = value
        End Set
        Get
            Return m_DataEntrada
        End Get
    End Property

    <DataMember()>
    Public Property DataValidade As String
        Set(value As String)
            m_DataValidade = value
        End Set
        Get
            Return m_DataValidade
        End Get
    End Property

    <DataMember()>
    Public Property Fornecedor As String
        Set(value As String)
            m_Fornecedor = value
        End Set
        Get
            Return m_Fornecedor
        End Get
    End Property

    <DataMember()>
    Public Property Quantidade As Double
        Set(value As Double)
            m_Quantidade = value
        End Set
        Get
            Return m_Quantidade
        End Get
    End Property

    <DataMember()>
    Public Property LinhaComercial As Integer
        Set(value As Integer)
            m_LinhaComercial = value
        End Set
        Get
            Return m_LinhaComercial
        End Get
    End Property

End Class
