Imports System.IO
Imports System.Runtime.Serialization
Imports lorreTia
Imports Xunit

''' <summary>
''' Checks that result types serialize under their wire names and that an additional tax passes
''' DataAnnotations validation.
''' </summary>
Public Class ContractTests

    <Fact>
    Public Sub AliasOfResultTypeTravelsAsItsWireName()
        Dim r As New SbsResult With {.Type = EnumResultType.success, .Message = "m"}
        Dim ser As New DataContractSerializer(GetType(SbsResult))
        Dim ms As New MemoryStream
        ser.WriteObject(ms, r)
        Dim xml As String = Text.Encoding.UTF8.GetString(ms.ToArray)
        ' The enum member is written as the text success inside the Type element. Reading the same
        ' bytes back restores EnumResultType.success.
        Assert.Contains(">success</Type>", xml)
        ms.Position = 0
        Assert.Equal(EnumResultType.success, DirectCast(ser.ReadObject(ms), SbsResult).Type)

        r.Type = EnumResultType.error
        ' A fresh stream keeps the second document from being appended after the first.
        ms = New MemoryStream
        ser.WriteObject(ms, r)
        Assert.Contains(">error</Type>", Text.Encoding.UTF8.GetString(ms.ToArray))
    End Sub

    <Fact>
    Public Sub AnAdditionalTaxPassesDataAnnotationsValidation()
        Dim taxa As New SbsTaxaAdicionalEx With {.ClassificacaoTipoTx = 2}
        ' All properties are validated, because the last argument is True, and a tax with
        ' ClassificacaoTipoTx 2 must report no failures.
        Assert.True(ComponentModel.DataAnnotations.Validator.TryValidateObject(taxa, New ComponentModel.DataAnnotations.ValidationContext(taxa), Nothing, True))
    End Sub

End Class
