' Holds a customer code, a user id and a password, plus the inherited result status, as one
' serializable object. Each property passes straight through to its own field, and none declares a
' length limit.
Imports System.Runtime.Serialization

<DataContract()>
Public Class SbsClienteAutenticacao
    Inherits SbsResult


    Private _CODIGO As String
    Private _USERID As String
    Private _PASSWR As String

    <DataMember()>
    Public Property Codigo As String
        Get
            Return _CODIGO
        End Get
        Set(value As String)
            _CODIGO = value
        End Set
    End Property

    <DataMember()>
    Public Property UserId As String
        Get
            Return _USERID
        End Get
        Set(value As String)
            _USERID = value
        End Set
    End Property

    <DataMember()>
    Public Property PassWord As String
        Get
            Return _PASSWR
        End Get
        Set(value As String)
            _PASSWR = value
        End Set
    End Property

    Public Sub New()
    End Sub

End Class
