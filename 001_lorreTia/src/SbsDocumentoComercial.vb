' Groups a commercial document's header, its lines and its batch lines into one serializable
' result.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsDocumentoComercial
    Inherits SbsResult

    ''' <summary>
    ''' The field initializers give a new instance an empty header and empty lists.
    ''' DataContractSerializer skips constructors and initializers, so after deserialization a
    ''' member missing from the payload stays Nothing.
    ''' </summary>
    Private m_Document_Header As New SbsDocumentoComercialCab
    Private m_Document_Rows As New List(Of SbsDocumentoComercialLin)
    Private m_Document_Lotes As New List(Of SbsDocumentoComercialLoteLin)

    <DataMember()>
    Public Property DocHeader As SbsDocumentoComercialCab
        Set(value As SbsDocumentoComercialCab)
            m_Document_Header = value
        End Set
        Get
            Return m_Document_Header
        End Get
    End Property

    <DataMember()>
    Public Property DocLines As List(Of SbsDocumentoComercialLin)
        Set(value As List(Of SbsDocumentoComercialLin))
            ' The setter keeps the caller's list reference without copying it, so later changes to
            ' that list show here.
            m_Document_Rows = value
        End Set
        Get
            Return m_Document_Rows
        End Get
    End Property

    <DataMember()>
    Public Property DocLotes As List(Of SbsDocumentoComercialLoteLin)
        Set(value As List(Of SbsDocumentoComercialLoteLin))
            m_Document_Lotes = value
        End Set
        Get
            Return m_Document_Lotes
        End Get
    End Property

    Public Enum enumDocumentType
        compras
        vendas
    End Enum

End Class
