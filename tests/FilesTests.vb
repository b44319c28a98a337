Imports BELNOVIK.IO
Imports Xunit

Public Class FilesTests
    <Fact>
    Public Sub SafeFilenameTrimsAndTurnsEachRunOfInvalidCharactersIntoOneUnderscore()
        ' The input is trimmed to "a//b c.txt", the run "//" becomes one "_", and the space is
        ' kept by default.
        Assert.Equal("a_b c.txt", Files.SafeFilename("  a//b c.txt "))
        ' With True and "-", each space becomes "-".
        Assert.Equal("a-b-c.txt", Files.SafeFilename("a b c.txt", True, "-"))
    End Sub

    <Fact>
    Public Sub SafeDownloadFilenameUsesUnderscoresAndDropsCommasAndSemicolons()
        Assert.Equal("my_report_v1.pdf", Files.SafeDownloadFilename(" my report, v1;.pdf"))
    End Sub
End Class
