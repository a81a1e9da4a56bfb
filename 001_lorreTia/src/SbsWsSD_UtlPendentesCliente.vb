' Contracts for a customer's pending amounts: the input gives a customer code, and the output,
' which extends SbsResult, returns a list of portfolio entries, each a description and a Double
' total.
Imports System.Runtime.Serialization


<DataContract()> Public Class SbsUtlPendentesClienteInput
    <DataMember()> Public Property CodigoCliente As String
End Class

<DataContract()> Public Class SbsUtlPendentesClienteOutput
    Inherits SbsResult
    <DataMember()> Public Property Linhas As New List(Of SbsUtlPendentesClienteCarteira)
End Class

<DataContract()> Public Class SbsUtlPendentesClienteCarteira
    Private _CARTEIRADESCR As String
    <DataMember()> Public Property CarteiraDescricao() As String
        Get
            Return _CARTEIRADESCR
        End Get
        Set(ByVal value As String)
            _CARTEIRADESCR = value
        End Set
    End Property

    ''' <summary>
    ''' Total is a Double, so sums built from it can show small binary rounding differences.
    ''' </summary>
    Private _TOTAL As Double
    <DataMember()> Public Property Total() As Double
        Get
            Return _TOTAL
        End Get
        Set(ByVal value As Double)
            _TOTAL = value
        End Set
    End Property
End Class
