Imports System.Runtime.Serialization

''' <summary>
''' A lot line together with the document it was moved in.
''' </summary>
<DataContract()>
Public Class SbsDocumentoComercialLoteLinExt
    Inherits SbsDocumentoComercialLoteLin

    ''' <summary>
    ''' These four fields add the document's identity to an inherited lot line.
    ''' DataContractSerializer writes the base class's members first and then these, each group in
    ''' alphabetical order.
    ''' </summary>
    Private m_TipoDocumento As String
    Private m_Serie As String
    Private m_Numero As Integer
    ''' <summary>
    ''' Ano is an Integer that reads 0 when unset; nothing checks it against DataEntrada or the
    ''' other inherited dates.
    ''' </summary>
    Private m_Ano As Integer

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
    Public Property Serie As String
        Set(value As String)
            m_Serie = value
        End Set
        Get
            Return m_Serie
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
    Public Property Ano As Integer
        Set(value As Integer)
            m_Ano = value
        End Set
        Get
            Return m_Ano
        End Get
    End Property

End Class
