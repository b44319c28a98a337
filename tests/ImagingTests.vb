Imports BELNOVIK.Imaging
Imports Xunit

Public Class ImagingTests
    <Fact>
    Public Sub FilenameExtensionGivesTheExtensionOrEmptyForNoType()
        Assert.Equal("jpg", ImageUtilities.FilenameExtension(BitmapType.Jpeg))
        Assert.Equal("wdp", ImageUtilities.FilenameExtension(BitmapType.Wmp))
        ' Casting 0 to BitmapType must give an empty extension and not an exception.
        Assert.Equal("", ImageUtilities.FilenameExtension(CType(0, BitmapType)))
    End Sub

    <Fact>
    Public Sub MimeTypeToBitmapTypeMatchesExactTypesAndThrowsForOthers()
        Assert.Equal(BitmapType.Png, ImageUtilities.MimeTypeToBitmapType("image/png"))
        ' Anything after the bare type, such as a parameter, prevents the match, and the plain
        ' Exception must be thrown with that exact type.
        Assert.Throws(Of Exception)(Function() ImageUtilities.MimeTypeToBitmapType("image/png; charset=binary"))
    End Sub
End Class
