Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Global.Manager
Public Class clsImgManager
    ' Public Declarations
    Public Shared OriginalBitmap As Bitmap
    Public Shared DisplayedBitmap As Bitmap
    '
    ' Private Declarations
    Private ImageMask As String = "000000"
    '
    Public Shared arrImageDirectory As ArrayList

    ' Manager Functions
    Public Shared ScannerOutputDirectory As String = ""
    Public Shared arrManagment As New ArrayList
    '
    ' default visibility that any Regkey is needed
    Public Shared RegVisible As Boolean = False
    Public Shared RegCode As String = "Error"
    ' supportedMimeTypes is a string array that lists the mime types
    ' for the image formats this class supports. Note that besides the
    ' standard MIME type for JPEG it also recognizes the image/pjpeg value.
    Public Shared supportedMimeTypes As String() = {"image/gif", _
                                                     "image/jpeg", "image/pjpeg", _
                                                     "image/tiff", "image/x-png", "image/png", "image/bmp"}
    Private Const MIME_JPEG As String = "image/jpeg"
    Private Const MIME_PJPEG As String = "image/pjpeg"
    Private Const MIME_GIF As String = "image/gif"
    Private Const MIME_BMP As String = "image/bmp"
    Private Const MIME_TIFF As String = "image/tiff"
    Private Const MIME_PNG As String = "image/x-png"
    Private Const MIME_PNG2 As String = "image/png"

    ' The ImageFormatFromMimeType method is used to convert well known
    ' MIME types to their ImageFormat equivalents.
    Private Shared Function ImageFormatFromMimeType( _
             ByVal mimeType As String) As ImageFormat
        ' Any unlisted type throws ArgumentException.
        Select Case mimeType
            Case MIME_JPEG, MIME_PJPEG
                Return ImageFormat.Jpeg
            Case MIME_GIF
                Return ImageFormat.Gif
            Case MIME_BMP
                Return ImageFormat.Bmp
            Case MIME_TIFF
                Return ImageFormat.Tiff
            Case MIME_PNG, MIME_PNG2
                Return ImageFormat.Png
            Case Else
                Throw New ArgumentException( _
                    "Unsupported MIME type '" & mimeType & "'", _
                    "mimeType")
        End Select
    End Function

    ''' <summary>
    ''' Unlisted formats, such as a bitmap created in memory, fall back to image/bmp, so this never
    ''' throws for a non-null format.
    ''' </summary>
    Private Shared Function MimeTypeFromImageFormat( _
         ByVal format As ImageFormat) As String
        If format.Equals(ImageFormat.Jpeg) Then
            Return MIME_JPEG
        End If
        If format.Equals(ImageFormat.Gif) Then
            Return MIME_GIF
        End If
        If format.Equals(ImageFormat.Bmp) Then
            Return MIME_BMP
        End If
        If format.Equals(ImageFormat.Tiff) Then
            Return MIME_TIFF
        End If
        If format.Equals(ImageFormat.Png) Then
            Return MIME_PNG
        End If
        ' assume all others are bmps
        Return MIME_BMP
    End Function

    ''' <summary>
    ''' As the default property, manager(bitmap) returns the MIME type of the format the bitmap was
    ''' loaded from.
    ''' </summary>
    Default Readonly Property GetMimeType(ByVal bmImage As Bitmap) As String
        Get
            Return MimeTypeFromImageFormat(bmImage.RawFormat)
        End Get
    End Property

    ' Multipage Properties
    Public ReadOnly Property IsMultipage(ByVal bmImage As Bitmap) As Boolean
        Get
            ' Multipage check
            Dim FrameCount As Integer = Me.GetPagesCount(bmImage)
            ' Any count other than 1, including 0, reports multipage.
            If FrameCount = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Function GetSpecificPage(ByVal Imagem As System.Drawing.Image, ByVal PageNumber As Integer) As Bitmap
        Dim mstream As New System.IO.MemoryStream
        Dim objDimension As FrameDimension
        Dim objGuid As System.Guid
        ' Only the first frame dimension is used. For a TIFF that is pages, for an animated GIF it
        ' is time frames. PageNumber is zero-based and must be below GetPagesCount, and the source
        ' is left on the selected frame.
        objGuid = Imagem.FrameDimensionsList(0)
        objDimension = New FrameDimension(objGuid)
        Imagem.SelectActiveFrame(objDimension, PageNumber)
        ' Re-encoding the active frame as BMP gives a single-frame image that no longer depends on
        ' the multipage source.
        Imagem.Save(mstream, ImageFormat.Bmp)
        'returning Image
        Dim imgReturn As Image
        ' Image.FromStream needs the stream to stay open for the returned image's lifetime, so
        ' mstream is not closed here.
        imgReturn = Image.FromStream(mstream)
        ' The BMP round trip loses the resolution under libgdiplus, so the page's own is carried
        ' over, or 96 dpi, as on a Windows screen, where the file names none.
        If Imagem.HorizontalResolution > 0 Then
            CType(imgReturn, Bitmap).SetResolution(Imagem.HorizontalResolution, Imagem.VerticalResolution)
        Else
            CType(imgReturn, Bitmap).SetResolution(96, 96)
        End If
        mstream.Flush()
        mstream = Nothing
        Return imgReturn

    End Function

    Function GetPagesCount(ByVal Imagem As Image) As Integer
        'returning # pages
        Dim objDimension As FrameDimension
        Dim objGuid As System.Guid
        ' Counts frames along the first dimension only, so the result is pages for a TIFF and
        ' animation frames for a GIF.
        objGuid = Imagem.FrameDimensionsList(0)
        objDimension = New FrameDimension(objGuid)
        Return Imagem.GetFrameCount(objDimension)
    End Function

    Private Shared Sub SetIndexedPixel(ByVal x As Integer, ByVal y As Integer, ByVal bmd As BitmapData, ByVal pixel As Boolean)
        Dim index As Integer = y * bmd.Stride + (x >> 3)
        Dim p As Byte = System.Runtime.InteropServices.Marshal.ReadByte(bmd.Scan0, index)
        Dim mask As Byte = CByte(&H80 >> (x And &H7))
        If pixel Then
            p = CByte(p Or mask)
        Else
            p = CByte(p And (mask Xor 255))
        End If

        System.Runtime.InteropServices.Marshal.WriteByte(bmd.Scan0, index, p)
    End Sub

    ' 24bpp RGB or 32bpp ARGB Bitmap -> 1bpp Bitmap by brightness threshold
    Public Shared Function Transform_1bpp(ByVal img As Bitmap) As Bitmap

        Dim bm_dest As Bitmap
        If img.PixelFormat <> PixelFormat.Format32bppPArgb Then
            Dim b As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppPArgb)
            Dim graphicsObject As Graphics = Graphics.FromImage(b)

            graphicsObject.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, _
                                     img.Width, img.Height, GraphicsUnit.Pixel)
            img.Dispose()
            graphicsObject.Dispose()
            img = b
        End If

        Dim bmSrc As BitmapData = img.LockBits(New Rectangle(0, 0, img.Width, img.Height), ImageLockMode.ReadOnly, img.PixelFormat)
        bm_dest = New Bitmap(img.Width, img.Height, PixelFormat.Format1bppIndexed)
        Dim bmd_dest As BitmapData = bm_dest.LockBits(New Rectangle(0, 0, bm_dest.Width, bm_dest.Height), ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed)

        Dim x As Integer
        For y As Integer = 0 To img.Height - 1 Step 1
            For x = 0 To img.Width - 1 Step 1
                Dim i As Integer = y * bmSrc.Stride + x * 4
                Dim original As Color = Color.FromArgb(System.Runtime.InteropServices.Marshal.ReadByte(bmSrc.Scan0, i + 2), _
                                                        System.Runtime.InteropServices.Marshal.ReadByte(bmSrc.Scan0, i + 1), _
                                                        System.Runtime.InteropServices.Marshal.ReadByte(bmSrc.Scan0, i))
                If original.GetBrightness() > 0.5F Then SetIndexedPixel(x, y, bmd_dest, True)
            Next
        Next
        bm_dest.UnlockBits(bmd_dest)
        img.UnlockBits(bmSrc)

        'BMP round trip
        Dim ms As New System.IO.MemoryStream
        bm_dest.Save(ms, ImageFormat.Bmp)
        Dim bm As Bitmap = CType(Image.FromStream(ms), Bitmap)
        ms.Flush()
        ms = Nothing

        Return bm
    End Function

    Enum CompressionEnum
        None = 0
        CCITT3 = 1
        CCITT4 = 2
        LZW = 3
        RLE = 4
        JPG = 5
    End Enum
    Enum OutputFormatEnum
        BMP = 0
        TIF = 1
        JPG = 2
        GIF = 3
        PNG = 4
    End Enum
    Public Event SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer)

    ''' <summary>
    ''' Called right after the bitmap's Dispose. Under libgdiplus Dispose has freed all that the
    ''' bitmap held, and no GDI handles were made for it, so nothing is left to free.
    ''' </summary>
    Public Shared Sub DestroyHandles(ByVal bmImage As Bitmap)
    End Sub

    ''' <summary>
    ''' The first name ImageMask gives, counting from 1, that no file in Folder bears (without its
    ''' extension); "" if Folder does not exist.
    ''' </summary>
    Public Function GetImageNumber(ByVal Folder As String) As String
        If Not Directory.Exists(Folder) Then Return ""
        Dim Names As New ArrayList
        For Each sFile As String In Directory.GetFiles(Folder)
            Names.Add(Path.GetFileNameWithoutExtension(sFile))
        Next
        Dim Number As Integer = 1
        Do While Names.Contains(Format(Number, ImageMask))
            Number += 1
        Loop
        Return Format(Number, ImageMask)
    End Function

    ''' <summary>
    ''' Saves bmImage as BMP, JPG (at JPGQuality), GIF or PNG through System.Drawing, and as TIF
    ''' through FreeImage, since libgdiplus writes neither 1bpp nor multi-page TIFF. A multipage
    ''' bitmap is saved as TIF with all its pages: the edited copy from arrManagment where there
    ''' is one, otherwise the page itself, with SaveMultipageProgress for each page. CCITT3 and
    ''' CCITT4 pages are made 1bpp first.
    ''' </summary>
    Public Sub SaveImageFile(ByVal FileName As String, ByVal bmImage As Bitmap, ByVal ImgFormat As OutputFormatEnum, ByVal Compression As CompressionEnum, ByVal JPGQuality As Integer)
        Dim Multipage As Boolean = Me.IsMultipage(bmImage)

        If ImgFormat = OutputFormatEnum.TIF Or Multipage Then
            Dim Flags As FreeImageAPI.FREE_IMAGE_SAVE_FLAGS
            Select Case Compression
                Case CompressionEnum.CCITT3
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_CCITTFAX3
                Case CompressionEnum.CCITT4
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_CCITTFAX4
                Case CompressionEnum.LZW
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_LZW
                Case CompressionEnum.RLE
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_PACKBITS
                Case CompressionEnum.JPG
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_JPEG
                Case Else
                    Flags = FreeImageAPI.FREE_IMAGE_SAVE_FLAGS.TIFF_NONE
            End Select

            Dim Pages As Integer = 1
            If Multipage Then Pages = Me.GetPagesCount(bmImage)
            Dim Target As UInteger = FreeImageAPI.FreeImage.OpenMultiBitmap(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF, FileName, True, False, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            For i As Integer = 0 To Pages - 1
                Dim pg As Bitmap = bmImage
                If Multipage Then
                    If arrManagment(i) Is Nothing Then
                        pg = Me.GetSpecificPage(bmImage, i)
                    Else
                        pg = CType(arrManagment(i), Bitmap)
                    End If
                End If

                ' FreeImage takes the rows as 32 bits, 24 for JPEG (which has no alpha), or 1 bit
                ' for CCITT, whose palette from Transform_1bpp is black then white.
                Dim Bpp As Integer = 32
                Dim PxFormat As PixelFormat = PixelFormat.Format32bppArgb
                Dim Src As Bitmap = pg
                If Compression = CompressionEnum.CCITT3 Or Compression = CompressionEnum.CCITT4 Then
                    ' Transform_1bpp disposes what it is given, so it gets a copy.
                    Src = Transform_1bpp(CType(pg.Clone, Bitmap))
                    Bpp = 1
                    PxFormat = PixelFormat.Format1bppIndexed
                ElseIf Compression = CompressionEnum.JPG Then
                    Bpp = 24
                    PxFormat = PixelFormat.Format24bppRgb
                End If

                Dim bmd As BitmapData = Src.LockBits(New Rectangle(0, 0, Src.Width, Src.Height), ImageLockMode.ReadOnly, PxFormat)
                Dim dib As UInteger = FreeImageAPI.FreeImage.ConvertFromRawBits(bmd.Scan0, Src.Width, Src.Height, bmd.Stride, Bpp, &HFF0000, &HFF00, &HFF, True)
                Src.UnlockBits(bmd)
                ' A new 1-bit FreeImage bitmap has an all-black palette; entry 1 is made white.
                If Bpp = 1 Then System.Runtime.InteropServices.Marshal.WriteInt32(FreeImageAPI.FreeImage.GetPalette(dib), 4, &HFFFFFF)
                ' Resolution in dots per metre, as the page had it.
                FreeImageAPI.FreeImage.SetDotsPerMeterX(dib, pg.HorizontalResolution / 0.0254)
                FreeImageAPI.FreeImage.SetDotsPerMeterY(dib, pg.VerticalResolution / 0.0254)
                FreeImageAPI.FreeImage.AppendPage(Target, dib)
                FreeImageAPI.FreeImage.Unload(dib)

                If Not (Src Is pg) Then Src.Dispose()
                If Multipage Then
                    If arrManagment(i) Is Nothing Then pg.Dispose()
                    RaiseEvent SaveMultipageProgress(Pages - 1, i)
                End If
            Next
            ' The file is written as it closes.
            FreeImageAPI.FreeImage.CloseMultiBitmap(Target, Flags)
            Exit Sub
        End If

        Select Case ImgFormat
            Case OutputFormatEnum.BMP
                bmImage.Save(FileName, ImageFormat.Bmp)
            Case OutputFormatEnum.JPG
                Dim Codec As ImageCodecInfo = Nothing
                For Each Info As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
                    If Info.MimeType = MIME_JPEG Then Codec = Info
                Next
                Dim Params As New EncoderParameters(1)
                Params.Param(0) = New EncoderParameter(Encoder.Quality, CLng(JPGQuality))
                bmImage.Save(FileName, Codec, Params)
            Case OutputFormatEnum.GIF
                bmImage.Save(FileName, ImageFormat.Gif)
            Case OutputFormatEnum.PNG
                bmImage.Save(FileName, ImageFormat.Png)
        End Select
    End Sub

    ''' <summary>
    ''' These are Win32 values: BI_RGB marks uncompressed pixel data, and DIB_PAL_COLORS makes
    ''' colour indexes refer to the selected palette.
    ''' </summary>
    Private Const BI_RGB As Long = 0
    Private Const DIB_PAL_COLORS = 1

    ''' <summary>
    ''' Field order and widths must match the native BITMAP structure that GetObject fills.
    ''' </summary>
    Private Structure GDI32BITMAP
        Dim bmType As Integer
        Dim bmWidth As Integer
        Dim bmHeight As Integer
        Dim bmWidthBytes As Integer
        Dim bmPlanes As Short
        Dim bmBitsPixel As Short
        Dim bmBits As Integer
    End Structure

    ''' <summary>
    ''' Field order and widths must match the native BITMAPINFOHEADER: 40 bytes in all, with Integer
    ''' as 32 bits and Short as 16.
    ''' </summary>
    Private Structure GDI32BITMAPINFOHEADER
        Dim biSize As Integer
        Dim biWidth As Integer
        Dim biHeight As Integer
        Dim biPlanes As Short
        Dim biBitCount As Short
        Dim biCompression As Integer
        Dim biSizeImage As Integer
        Dim biXPelsPerMeter As Integer
        Dim biYPelsPerMeter As Integer
        Dim biClrUsed As Integer
        Dim biClrImportant As Integer
    End Structure

    Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As Integer) As Integer
    Private Declare Function SelectObject Lib "gdi32" (ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    Private Declare Function GetObject Lib "gdi32" Alias "GetObjectA" (ByVal hObject As Integer, ByVal nCount As Integer, ByVal lpObject As Integer) As Integer
    Private Declare Function CreateDIBSection Lib "gdi32" (ByVal hDC As Integer, ByRef pBitmapInfo As GDI32BITMAPINFOHEADER, ByVal un As Integer, ByRef lplpVoid As Integer, ByVal handle As Integer, ByVal dw As Integer) As Integer
    Private Declare Function GetDIBits Lib "gdi32" (ByVal aHDC As Integer, ByVal hBitmap As Integer, ByVal nStartScan As Integer, ByVal nNumScans As Integer, ByVal lpBits As Integer, ByRef lpBI As GDI32BITMAPINFOHEADER, ByVal wUsage As Integer) As Integer
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As Integer) As Integer
    Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As Integer) As Integer
    Private Declare Function GdiFlush Lib "gdi32" () As Integer

End Class
End Namespace
