Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Imaging
Public Module BitmapExtensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Draw(image As BitmapFrame, ParamArray drawings() As Drawing) As BitmapFrame
        ' Width and Height are in 1/96-inch units, so for an image that is not at 96 DPI the
        ' output pixel size differs from PixelWidth and PixelHeight.
        Return Draw(image, Convert.ToInt32(image.Width), Convert.ToInt32(image.Height), drawings)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Draw(image As BitmapSource, width As Int32, height As Int32, ParamArray drawings() As Drawing) As BitmapFrame

        Dim drawingGroup As New DrawingGroup
        ' Makes the drawings in this group use high-quality scaling when they are rendered.
        RenderOptions.SetBitmapScalingMode(drawingGroup, BitmapScalingMode.HighQuality)
        For Each element In drawings
            drawingGroup.Children.Add(element)
        Next

        Dim drawingVisual As New DrawingVisual

        With drawingVisual.RenderOpen
            .DrawDrawing(drawingGroup)
            ' The drawing context must be closed before Render, or the visual has no committed
            ' content to draw.
            .Close()
        End With

        ' At 96 DPI, width and height are both pixels and 1/96-inch units. Drawings outside this
        ' area are clipped.
        Dim scaleImage As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Default)


        scaleImage.Render(drawingVisual)

        Return BitmapFrame.Create(scaleImage)

    End Function

    ''' <summary>
    ''' Resizes images at a specified ratio
    ''' </summary>
    ''' <param name="width">New width</param>
    ''' <param name="height">New height</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Resize(ByVal image As BitmapSource, width As Int32, height As Int32, offsetX As Double, offsetY As Double) As BitmapFrame
        ' The DPI factor converts 1/96-inch units to pixels. Example: an 800 px image at 192 DPI
        ' has Width 400. A target of 200 gives 0.5*0.5 = 0.25, which is 200 px.
        Dim scale As New ScaleTransform((width / image.Width) * (96 / image.DpiX), (height / image.Height) * (96 / image.DpiY), offsetX, offsetY)
        Return BitmapFrame.Create(New TransformedBitmap(image, scale))
    End Function

    ''' <summary>
    ''' Resizes images at a specified ratio
    ''' </summary>
    ''' <param name="width">New width</param>
    ''' <param name="height">New height</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Resize(ByVal image As BitmapSource, width As Int32, height As Int32) As BitmapFrame
        Return Resize(image, width, height, 0, 0)
    End Function

    ''' <summary>
    ''' Resizes images at a specified ratio
    ''' </summary>
    ''' <param name="width">New width</param>
    ''' <param name="height">New height</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Resize(ByVal image As BitmapSource, width As Int32, height As Int32, cropRect As Int32Rect) As BitmapFrame
        ' cropRect is in source pixels and must lie inside the source image.
        Dim croppedImg As CroppedBitmap = New CroppedBitmap(image, cropRect)
        Return Resize(croppedImg, width, height, 0, 0)
    End Function

    ''' <summary>
    ''' Extension method that encodes the selected image into the selected file type from the BitmapType Enum.  Leaving out the optional validation level for Jpeg or Wmp 
    ''' File types, which is a whole number between 0 and 100, will default the validation level to 85.
    ''' </summary>
    ''' <param name="targetFrame">Image framework to be converted into a byte array</param>
    ''' <param name="qualityLevel">1 - 100 qualityLevel</param>
    ''' <param name="bType">Accepted File Types: BmP, Gif, Wmp, Tiff, Png, Jpeg</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToByteArray(targetFrame As BitmapFrame, Optional qualityLevel As Integer = 85, Optional bType As BitmapType = BitmapType.Jpeg) As Byte()
        Dim newBuffer As Byte() = Nothing
        Using ms As New MemoryStream
            Dim encoder As BitmapEncoder = Nothing
            Select Case bType
                Case BitmapType.Bmp
                    encoder = New BmpBitmapEncoder
                Case BitmapType.Gif
                    encoder = New GifBitmapEncoder
                Case BitmapType.Wmp
                    encoder = New WmpBitmapEncoder
                    ' ImageQualityLevel takes a fraction, so the default 85 becomes 0.85.
                    DirectCast(encoder, WmpBitmapEncoder).ImageQualityLevel = qualityLevel / 100
                    DirectCast(encoder, WmpBitmapEncoder).QualityLevel = qualityLevel
                Case BitmapType.Tiff
                    encoder = New TiffBitmapEncoder
                Case BitmapType.Png
                    encoder = New PngBitmapEncoder
                Case BitmapType.Jpeg
                    encoder = New JpegBitmapEncoder
                    ' JPEG QualityLevel accepts 1 to 100.
                    DirectCast(encoder, JpegBitmapEncoder).QualityLevel = qualityLevel
                Case Else
                    ' Values not listed, such as an unset 0, end here.
                    Throw New Exception("Encoder not specified for BitmapType " + bType.ToString())
            End Select

            ' Only this single frame is encoded.
            encoder.Frames.Add(targetFrame)
            encoder.Save(ms)
            ' The buffer is copied out before the Using block disposes the stream.
            newBuffer = ms.ToArray()
        End Using
        Return newBuffer

    End Function


End Module

End Namespace
