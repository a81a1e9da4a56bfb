' Serializable result carrying a name and an image string as public fields.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations


<DataContract()>
Public Class SbsDocumentoComercialPdf
    Inherits SbsResult

    <DataMember()>
    Public Name As String

    <DataMember()>
    Public Imagem As String

End Class
