Imports System.IO

''' <summary>
''' Reads keys from an INI file: "[section]" lines, then "key=value" lines. Section and key names
''' ignore case; a key or section that is missing, or a file that does not exist, reads "".
''' </summary>
Public Class IniFile

    Private ReadOnly mPath As String

    Public Sub New(ByVal sPath As String)
        mPath = sPath
    End Sub

    Public Function Read(ByVal Key As String, ByVal Section As String) As String
        If Not File.Exists(mPath) Then Return ""
        Dim sCurrent As String = ""
        For Each sLine As String In File.ReadAllLines(mPath)
            sLine = sLine.Trim
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                sCurrent = sLine.Substring(1, sLine.Length - 2).Trim
            ElseIf sLine.Contains("=") AndAlso Not sLine.StartsWith(";") AndAlso String.Equals(sCurrent, Section, StringComparison.OrdinalIgnoreCase) Then
                Dim iPos As Integer = sLine.IndexOf("=")
                If String.Equals(sLine.Substring(0, iPos).Trim, Key, StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(iPos + 1).Trim
            End If
        Next
        Return ""
    End Function

End Class
