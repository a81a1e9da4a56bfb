Imports System.Runtime.Serialization

''' <summary>
''' Every entity inherits these three members. The serializer writes base-class members before the
''' derived class's own ones. Some jobs return an SbsCliente where an SbsResult is declared, so it is a
''' known type.
''' </summary>
<DataContract()>
<KnownType(GetType(SbsCliente))>
Public Class SbsResult

    Private _resulttype As EnumResultType
    Private _resultmessage As String
    Private _error As Int64


    ''' <summary>
    ''' A result built in code reports success, an empty message and error 0 until a handler changes
    ''' them. Deserialized instances take their values from the payload instead.
    ''' </summary>
    Public Sub New()
        _resulttype = EnumResultType.success
        _resultmessage = ""
        _error = 0
    End Sub

    <DataMember()>
    Public Property Type As EnumResultType
        Get
            Return _resulttype
        End Get
        Set(ByVal value As EnumResultType)
            _resulttype = value
        End Set
    End Property

    <DataMember()>
    Public Property Message As String
        Get
            Return _resultmessage
        End Get
        Set(ByVal value As String)
            _resultmessage = value
        End Set
    End Property

    <DataMember()>
    Public Property Erro As Int64
        Get
            Return _error
        End Get
        Set(ByVal value As Int64)
            _error = value
        End Set
    End Property


End Class
