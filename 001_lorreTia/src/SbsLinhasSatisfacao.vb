' Bundles a list of satisfaction lines and a list of lot entries with the inherited result status
' into one serializable object.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsLinhasSatisfacao
    Inherits SbsResult

    ''' <summary>
    ''' Both lists start out empty, not Nothing, when the object is constructed. Deserialization
    ''' skips field initializers, and a setter can assign Nothing, so callers cannot rely on the
    ''' lists being present.
    ''' </summary>
    Private m_Linhas As List(Of SbsLinhaDeSatisfacao) = New List(Of SbsLinhaDeSatisfacao)
    Private m_Lotes As List(Of SbsDocumentoComercialLoteLinExt) = New List(Of SbsDocumentoComercialLoteLinExt)

    <DataMember()>
    Public Property Linhas As List(Of SbsLinhaDeSatisfacao)
        Get
            Return m_Linhas
        End Get
        Set(ByVal value As List(Of SbsLinhaDeSatisfacao))
            m_Linhas = value
        End Set
    End Property

    <DataMember()>
    Public Property Lotes As List(Of SbsDocumentoComercialLoteLinExt)
        Get
            Return m_Lotes
        End Get
        Set(ByVal value As List(Of SbsDocumentoComercialLoteLinExt))
            m_Lotes = value
        End Set
    End Property

End Class
