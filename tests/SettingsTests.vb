Imports System.IO
Imports cydeLia
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub SettingsAreReadFromTheIniFileAndPasswordsDecrypted()
        Dim ini As String = Path.GetTempFileName
        Try
            ' WsSettings reads from the file named here, so this points it at the temporary ini
            ' file.
            SbsHlpDb.mConfigFile = ini
            ' The password is stored in the form EncriptaX produces, so that DBPassword has to
            ' decrypt it back to "segredo".
            Dim stored As String = New WsSettings().EncriptaX("segredo")
            File.WriteAllLines(ini, {"[MS SqlServer]", "BDServer=127.0.0.1,1", "BDPassword=" & stored, "[api next]", "ApiUser = web", "ApiPassword=naoencriptada"})
            Dim s As New WsSettings
            Assert.Equal("127.0.0.1,1", s.DBServer)
            Assert.Equal("segredo", s.DBPassword)
            Assert.Equal("web", s.ApiUser)
            ' A plain-text ApiPassword reads as empty, and ApiEmpresa, which has no key in the
            ' file, also reads as empty.
            Assert.Equal("", s.ApiPassWord)
            Assert.Equal("", s.ApiEmpresa)
        Finally
            ' The file name is cleared so that later tests do not read this deleted file.
            SbsHlpDb.mConfigFile = ""
            File.Delete(ini)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutTheFinalizeKeyDocumentsAreNotFinalized()
        Dim s As New WsSettings
        ' Clearing the private field through reflection stands for an ini file without the key.
        GetType(WsSettings).GetField("mDocEncFinaliza", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(s, Nothing)
        Assert.False(s.DocEncFinaliza)
    End Sub

End Class
