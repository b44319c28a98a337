' Static helpers that turn arbitrary text into usable file names. Invalid file-name characters
' become underscores, and download names also turn spaces into underscores and drop commas and
' semicolons.
Imports System.Text.RegularExpressions
Imports System.IO

Namespace IO
Public MustInherit Class Files
    Protected Sub New()
    End Sub

    Public Shared Function SafeDownloadFilename(filename As String) As String
        Return SafeFilename(filename, True).Replace(",", "").Replace(";", "")
    End Function

    Public Shared Function SafeFilename(inName As String, Optional ReplaceSpace As Boolean = False, Optional SpaceReplaceText As String = "_") As String
        Dim fn As String = inName.Trim()
        If ReplaceSpace = True Then fn = fn.Replace(" ", SpaceReplaceText)
        Dim regexSearch As String = Regex.Escape(New String(Path.GetInvalidFileNameChars()))
        ' Each run of invalid characters becomes a single underscore.
        Dim pattern As String = String.Format("[{0}]+", regexSearch)
        Return Regex.Replace(fn, pattern, "_")
    End Function
End Class
End Namespace
