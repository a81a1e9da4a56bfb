' Pairs a measure-type code and a measure code with a description as a serializable contract; the
' three properties store and return their fields unchanged, and no validation attribute is
' applied.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsArtigoTiposMedida
    Inherits SbsResult

    Private _CODTIPOM As String
    Private _CODMED As String
    Private _DESCRICA As String

    ''' <summary>
    ''' Null or empty codes are kept as given; nothing here checks them.
    ''' </summary>
    <DataMember()>
    Public Property CodTipoMedida As String
        Set(value As String)
            _CODTIPOM = value
        End Set
        Get
            Return _CODTIPOM
        End Get
    End Property

    <DataMember()>
    Public Property CodMedida As String
        Set(value As String)
            _CODMED = value
        End Set
        Get
            Return _CODMED
        End Get
    End Property

    <DataMember()>
    Public Property Descricao As String
        Set(value As String)
            _DESCRICA = value
        End Set
        Get
            Return _DESCRICA
        End Get
    End Property

End Class
