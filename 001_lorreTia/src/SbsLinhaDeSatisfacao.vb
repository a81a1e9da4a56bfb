' Describes one line of a commercial document as a data contract. The line is located by document
' type, series, year, number and line, and it carries an article, a quantity, a date and the line
' of an original document, plus the inherited result status. Every property passes straight
' through to its field.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations

<DataContract()>
Public Class SbsLinhaDeSatisfacao
    Inherits SbsResult

    ''' <summary>
    ''' Together these five fields identify the line. This class does not check that they are filled
    ''' in or consistent.
    ''' </summary>
    Private m_Tipo As String
    Private m_Numero As Integer
    Private m_Serie As String
    Private m_Ano As Integer
    Private m_Linha As Integer

    Private m_ArtigoID As String
    Private m_Quantidade As Double
    Private m_Data As Date
    Private m_ORLIN As Integer

    Public Sub New()

    End Sub

    <DataMember()>
    Public Property TipoDocumento As String
        Get
            Return m_Tipo
        End Get
        Set(ByVal value As String)
            m_Tipo = value
        End Set
    End Property

    <DataMember()>
    Public Property Numero As Integer
        Get
            Return m_Numero
        End Get
        Set(ByVal value As Integer)
            m_Numero = value
        End Set
    End Property

    <DataMember()>
    Public Property Serie As String
        Get
            Return m_Serie
        End Get
        Set(ByVal value As String)
            m_Serie = value
        End Set
    End Property

    <DataMember()>
    Public Property Ano As Integer
        Get
            Return m_Ano
        End Get
        Set(ByVal value As Integer)
            m_Ano = value
        End Set
    End Property

    <DataMember()>
    Public Property Linha As Integer
        Get
            Return m_Linha
        End Get
        Set(ByVal value As Integer)
            m_Linha = value
        End Set
    End Property


    <DataMember(), StringLength(20)>
    Public Property Artigo As String
        Get
            Return m_ArtigoID
        End Get
        Set(ByVal value As String)
            m_ArtigoID = value
        End Set
    End Property

    ''' <summary>
    ''' Range(0, 9999999) is checked only by DataAnnotations validation. The setter accepts any
    ''' Double, so -1 or 10000000 is stored as given and fails only when the object is validated.
    ''' </summary>
    <DataMember(), Range(0, 9999999)>
    Public Property Quantidade As Double
        Get
            Return m_Quantidade
        End Get
        Set(ByVal value As Double)
            m_Quantidade = value
        End Set
    End Property

    ''' <summary>
    ''' Until it is set, Data holds the default value of the Date type.
    ''' </summary>
    <DataMember()>
    Public Property Data As Date
        Get
            Return m_Data
        End Get
        Set(ByVal value As Date)
            m_Data = value
        End Set
    End Property

    ''' <summary>
    ''' DocOriginalLinha is backed by m_ORLIN and reads 0 when not set.
    ''' </summary>
    <DataMember()>
    Public Property DocOriginalLinha As Integer
        Get
            Return m_ORLIN
        End Get
        Set(ByVal value As Integer)
            m_ORLIN = value
        End Set
    End Property

End Class
