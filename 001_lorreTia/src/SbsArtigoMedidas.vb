' Carries an article code, its description, and its horizontal and vertical measure codes and
' measure types as a serializable contract; each property is a direct read or write of one field.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsArtigoMedidas
    Inherits SbsResult

    Private _CODIGO As String
    Private _NOME As String
    Private _TMHOR As String
    Private _TMVER As String
    Private _MEDHOR As String
    Private _MEDVERT As String

    <DataMember()>
    Public Property Codigo As String
        Set(value As String)
            _CODIGO = value
        End Set
        Get
            Return _CODIGO
        End Get
    End Property

    ''' <summary>
    ''' Descricao is backed by _NOME. The measure properties use the same field names as SbsArtigo
    ''' but different property names, so their serialized elements differ between the two classes,
    ''' and no length limits are declared here.
    ''' </summary>
    <DataMember()>
    Public Property Descricao As String
        Set(value As String)
            _NOME = value
        End Set
        Get
            Return _NOME
        End Get
    End Property

    <DataMember()>
    Public Property TipoMedidaHor As String
        Set(value As String)
            _TMHOR = value
        End Set
        Get
            Return _TMHOR
        End Get
    End Property

    <DataMember()>
    Public Property TipoMedidaVer As String
        Set(value As String)
            _TMVER = value
        End Set
        Get
            Return _TMVER
        End Get
    End Property

    <DataMember()>
    Public Property CodMedidaHor As String
        Set(value As String)
            _MEDHOR = value
        End Set
        Get
            Return _MEDHOR
        End Get
    End Property

    <DataMember()>
    Public Property CodMedidaVer As String
        Set(value As String)
            _MEDVERT = value
        End Set
        Get
            Return _MEDVERT
        End Get
    End Property

End Class
