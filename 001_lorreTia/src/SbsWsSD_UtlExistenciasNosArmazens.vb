' Contracts for a per-warehouse stock query on one article: the input names the article, and the
' output, which extends SbsResult, returns a list with one SbsUtlExistenciasArmazens per entry.
' Each entry holds a warehouse code and six Double quantities, each in its own private field with
' plain accessors.
Imports System.Runtime.Serialization


<DataContract()> Public Class SbsUtlExistenciasNosArmazensInput
    <DataMember()> Public Property CodigoArtigo As String
End Class

<DataContract()> Public Class SbsUtlExistenciasNosArmazensOutput
    Inherits SbsResult
    ''' <summary>
    ''' The list is created by the initializer only for objects built in code; a deserialized reply
    ''' with no Linhas element keeps it as Nothing, not empty.
    ''' </summary>
    <DataMember()> Public Property Linhas As New List(Of SbsUtlExistenciasArmazens)
End Class

<DataContract()> Public Class SbsUtlExistenciasArmazens
    Private _ARMAZEM As String
    <DataMember()> Public Property Armazem() As String
        Get
            Return _ARMAZEM
        End Get
        Set(ByVal value As String)
            _ARMAZEM = value
        End Set
    End Property

    Private _EXISTENC As Double
    <DataMember()> Public Property Existencia() As Double
        Get
            Return _EXISTENC
        End Get
        Set(ByVal value As Double)
            _EXISTENC = value
        End Set
    End Property

    Private _STRESENC As Double
    <DataMember()> Public Property Reservadas() As Double
        Get
            Return _STRESENC
        End Get
        Set(ByVal value As Double)
            _STRESENC = value
        End Set
    End Property

    Private _DISPONIVEL As Double
    ''' <summary>
    ''' Disponivel is stored as sent and is not computed from Existencia and Reservadas here, so the
    ''' producer decides how the three relate.
    ''' </summary>
    <DataMember()> Public Property Disponivel() As Double
        Get
            Return _DISPONIVEL
        End Get
        Set(ByVal value As Double)
            _DISPONIVEL = value
        End Set
    End Property

    Private _ARMENCCL As Double
    <DataMember()> Public Property EncomendasClientes() As Double
        Get
            Return _ARMENCCL
        End Get
        Set(ByVal value As Double)
            _ARMENCCL = value
        End Set
    End Property

    Private _ARMENCFO As Double
    <DataMember()> Public Property EncomendasFornecedores() As Double
        Get
            Return _ARMENCFO
        End Get
        Set(ByVal value As Double)
            _ARMENCFO = value
        End Set
    End Property

    Private _PRAZO As Double
    <DataMember()> Public Property ExistenciaAPrazo() As Double
        Get
            Return _PRAZO
        End Get
        Set(ByVal value As Double)
            _PRAZO = value
        End Set
    End Property

End Class
