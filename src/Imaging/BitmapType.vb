' Image formats numbered from 1, so zero matches no member.
Namespace Imaging
Public Enum BitmapType
    Bmp = 1
    Gif = 2
    Jpeg = 3
    Png = 4
    Tiff = 5
    Wmp = 6
End Enum
End Namespace
