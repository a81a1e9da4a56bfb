Imports System.Runtime.Serialization

''' <summary>
''' A line of an order to manufacture. DataEntrega is text.
''' </summary>
<DataContract()>
Public Class SbsArtigosFabricoLine
    Inherits SbsResult

    ''' <summary>
    ''' Only the properties marked DataMember are serialized, under their own names, because the
    ''' class is a DataContract; the backing fields are not, and renaming a property changes the
    ''' contract.
    ''' </summary>
    Private m_DataEntrega As String
    Private m_NumeroLinha As Integer
    Private m_PrVendaUn As Double
    Private m_Quantidade As Double
    Private m_Variante As String

    ''' <summary>
    ''' The setter stores any text, Nothing included, without parsing it as a date.
    ''' </summary>
    <DataMember()>
    Public Property DataEntrega As String
        Set(value As String)
            m_DataEntrega = value
        End Set
        Get
            Return m_DataEntrega
        End Get
    End Property

    ''' <summary>
    ''' NumeroLinha reads 0 when a received message omits it, because DataContractSerializer creates
    ''' the object without running a constructor and the field keeps its default.
    ''' </summary>
    <DataMember()>
    Public Property NumeroLinha As Integer
        Set(value As Integer)
            m_NumeroLinha = value
        End Set
        Get
            Return m_NumeroLinha
        End Get
    End Property

    <DataMember()>
    Public Property PrVendaUn As Double
        Set(value As Double)
            m_PrVendaUn = value
        End Set
        Get
            Return m_PrVendaUn
        End Get
    End Property

    <DataMember()>
    Public Property Quantidade As Double
        Set(value As Double)
            m_Quantidade = value
        End Set
        Get
            Return m_Quantidade
        End Get
    End Property

    <DataMember()>
    Public Property Variante As String
        Set(value As String)
            m_Variante = value
        End Set
        Get
            Return m_Variante
        End Get
    End Property

End Class
