Imports System.Runtime.Serialization

''' <summary>
''' An order to manufacture: a header and its lines. A new instance has a header and an empty list.
''' </summary>
<DataContract()>
Public Class SbsDocumentoParaFabrico
    Inherits SbsResult

    Private m_Document_Header As New SbsDocumentoParaFabricoCab
    Private m_Document_Rows As New List(Of SbsArtigosFabricoLine)

    <DataMember()>
    Public Property DocHeader As SbsDocumentoParaFabricoCab
        Set(value As SbsDocumentoParaFabricoCab)
            m_Document_Header = value
        End Set
        Get
            Return m_Document_Header
        End Get
    End Property

    <DataMember()>
    Public Property DocLines As List(Of SbsArtigosFabricoLine)
        Set(value As List(Of SbsArtigosFabricoLine))
            m_Document_Rows = value
        End Set
        Get
            Return m_Document_Rows
        End Get
    End Property

End Class
