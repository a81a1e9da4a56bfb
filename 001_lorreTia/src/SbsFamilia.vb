Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' An article family: its code, name and group, and the rowversion of its last change.
''' </summary>
<DataContract()>
Public Class SbsFamilia
    Inherits SbsResult

    Private _COD As String
    Private _DESCR As String
    Private _GRUPO As String
    Private _DBTS As Byte()

    ''' <summary>
    ''' StringLength(20) is only metadata. The setter does not enforce it, so a longer Codigo is
    ''' stored until something runs DataAnnotations validation on the object.
    ''' </summary>
    <DataMember(), StringLength(20)>
    Public Property Codigo As String
        Set(value As String)
            _COD = value
        End Set
        Get
            Return _COD
        End Get
    End Property

    ''' <summary>
    ''' Nome reads and writes _DESCR.
    ''' </summary>
    <DataMember()>
    Public Property Nome As String
        Set(value As String)
            _DESCR = value
        End Set
        Get
            Return _DESCR
        End Get
    End Property

    <DataMember()>
    Public Property Grupo As String
        Set(value As String)
            _GRUPO = value
        End Set
        Get
            Return _GRUPO
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps the caller's array itself, not a copy, so later changes to that array show
    ''' here. The serializer writes the array as Base64.
    ''' </summary>
    <DataMember()>
    Public Property DataUltAlteracao As Byte()
        Set(value As Byte())
            _DBTS = value
        End Set
        Get
            Return _DBTS
        End Get
    End Property

End Class
