' Holds log data: LogEntry carries one record's fields, SbsLog wraps a single entry and LogEntrys
' a list of them. Both wrappers inherit the SbsResult status.
Imports System.Runtime.Serialization

Public Class LogEntry
    Public Property Id As Int64
    Public Property DataCriacao As Date
    Public Property Tipo As Int32
    Public Property Message As String
    Public Property Identificador As Int64
    Public Property Origem As String
    Public Property Utilizador As String
End Class

Public Class LogEntrys
    Inherits SbsResult
    Public Entrys As List(Of LogEntry)
    Public Sub New()

    End Sub
End Class


<DataContract()>
Public Class SbsLog
    Inherits SbsResult

    <DataMember()>
    Public Property Entry As New LogEntry
    Public Sub New()
    End Sub
End Class
