Imports System.IO
Imports System.Windows
Imports System.Web
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Imaging
''' <summary>
''' Class containing utils for resizing and cropping images.
''' </summary>
Public MustInherit Class ImageUtilities
    Protected Sub New()

    End Sub
   
    ''' <summary>
    ''' Encodes the selected image into the selected file type from the BitmapType Enum.  Then renders the encoded image to Bitmap Frame Object
    ''' </summary>
    ''' <param name="imageStream">Input data stream representing the image to be read</param>
    Public Shared Function ReadBitmapFrame(imageStream As MemoryStream) As BitmapFrame
        ' With BitmapCacheOption.None, pixels are decoded on use, so the stream must stay open
        ' while the frame is in use. Only the first frame is returned.
        Dim decoder As BitmapDecoder = BitmapDecoder.Create(imageStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
        Return decoder.Frames(0)
    End Function

    Public Shared Function ImageResize(image As BitmapFrame, longSideSize As Integer, Optional scaleUp As Boolean = True) As BitmapFrame

        'First check that the image is not smaller than the new size.  If scaleup as false, simply return the original image
        If (longSideSize > image.Width) And (longSideSize > image.Height) And Not scaleUp Then
            Return BitmapFrame.Create(image)
        End If

        ' Logic to resize
        Dim newWidth As Integer
        Dim newHeight As Integer

        ' A square image takes the else branch and both sides become longSideSize. Example:
        ' 1200x800 with longSideSize 600 gives 600x400.
        If image.Width > image.Height Then
            ' if width is longer than height
            newWidth = longSideSize
            newHeight = CType((image.Height * longSideSize) / image.Width, Integer)
        Else
            ' If height is longer than width
            newWidth = CType((image.Width * longSideSize) / image.Height, Integer)
            newHeight = longSideSize
        End If

        Return BitmapFrame.Create(image).Resize(newWidth, newHeight)

    End Function


    ''' <summary>
    ''' Resizes and crops image to standard digital frame ratio of 4x3
    ''' </summary>
    ''' <param name="image">Bitmap Object being modified</param>
    ''' <param name="longSideSize">Size of the longest side after resizing</param>
    Public Shared Function ImageAutoCrop(image As BitmapFrame, longSideSize As Integer) As BitmapFrame

        Dim newWidth As Integer = longSideSize
        Dim newHeight As Integer = CType(longSideSize * 0.75, Integer)
        Dim resize_image As BitmapFrame

        ' The target is 4:3 landscape. Example: longSideSize 800 gives 800x600.
        If (image.PixelHeight / image.PixelWidth = 0.75) Then
            ' If resize ratio of original is the same as new ratio no need to crop
            resize_image = image.Resize(newWidth, newHeight)


        ElseIf (image.PixelHeight / image.PixelWidth > 0.75) Then

            ' A taller image keeps its full width and is cropped from the top to width*0.75.
            ' Example: 1000x1000 is cropped to 1000x750.
            resize_image = image.Resize(newWidth, newHeight, New Int32Rect(0, 0, image.PixelWidth, CType(image.PixelWidth * 0.75, Integer)))

        ElseIf (image.PixelHeight / image.PixelWidth < 0.75) Then
            ' A wider image is cropped to height/0.75 and centred horizontally. Example: 1600x900
            ' gives cropWidth 1200 at x 200.
            Dim cropWidth As Integer = CType(image.PixelHeight / 0.75, Integer)

            resize_image = image.Resize(newWidth, newHeight, New Int32Rect(CType((image.PixelWidth - cropWidth) / 2, Integer), 0, cropWidth, image.PixelHeight))

        Else
            ' Original code for old Frame picture size 7.5 x 5.5
            Dim x As Integer = CType(image.PixelWidth * 0.0375, Integer)
            Dim y As Integer = CType(image.PixelHeight * 0.1333, Integer)
            Dim width As Integer = image.PixelWidth - (2 * x)
            Dim height As Integer = CType(width * 0.75, Integer)

            resize_image = BitmapFrame.Create(image).Resize(newWidth, newHeight, New Int32Rect(x, y, width, height))
        End If

        Return resize_image

    End Function

    ''' <summary>
    ''' Unknown values return an empty string rather than throwing, unlike MimeTypeToBitmapType.
    ''' </summary>
    Public Shared Function FilenameExtension(ByVal bType As BitmapType) As String
        Dim newExt As String
        Select Case bType
            Case BitmapType.Bmp
                newExt = "bmp"
            Case BitmapType.Gif
                newExt = "gif"
            Case BitmapType.Wmp
                newExt = "wdp"
            Case BitmapType.Tiff
                newExt = "tif"
            Case BitmapType.Png
                newExt = "png"
            Case BitmapType.Jpeg
                newExt = "jpg"
            Case Else
                newExt = ""
        End Select
   
        Return newExt
    End Function

    Public Shared Function MimeTypeToBitmapType(mime_type As String) As BitmapType
        ' Only these exact strings match; a value with parameters such as "; charset" throws.
        Select Case mime_type
            Case "image/vnd.ms-photo"
                Return BitmapType.Wmp
            Case "image/jpeg"
                Return BitmapType.Jpeg
            Case "image/png"
                Return BitmapType.Png
            Case "image/tiff"
                Return BitmapType.Tiff
            Case "image/bmp"
                Return BitmapType.Bmp
            Case "image/gif"
                Return BitmapType.Gif
            Case Else
                Throw New Exception("No BitmapType for MIME type " + mime_type)
        End Select

    End Function
End Class

End Namespace
