''' <summary>
''' FreeImage's view of an image file: the format it finds in the file, and a Bitmap of what it
''' loads, for the formats System.Drawing does not read (TGA, PCX, PSD, ...).
''' </summary>
Public Class FIManager
    ''' <summary>
    ''' FreeImage's own format numbers.
    ''' </summary>
    Public Enum FIF
        FIF_UNKNOWN = -1
        FIF_BMP = 0
        FIF_JPEG = 2
        FIF_PNG = 13
        FIF_TIFF = 18
        FIF_GIF = 25
    End Enum

    ''' <summary>
    ''' The format FreeImage finds in the file's content; FIF_UNKNOWN if none.
    ''' </summary>
    Public Function Get_FreeImage_Format(ByVal FileName As String) As FIF
        Return FreeImageAPI.FreeImage.GetFileType(FileName, 0)
    End Function

    ''' <summary>
    ''' Loads the file through FreeImage and copies it, as 32 bits, into a Format32bppArgb bitmap.
    ''' </summary>
    Public Function Bitmap_From_File(ByVal FileName As String) As Bitmap
        Dim dib As UInteger = FreeImageAPI.FreeImage.Load(Get_FreeImage_Format(FileName), FileName, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        Dim dib32 As UInteger = FreeImageAPI.FreeImage.ConvertTo32Bits(dib)
        FreeImageAPI.FreeImage.Unload(dib)

        Dim Width As Integer = FreeImageAPI.FreeImage.GetWidth(dib32)
        Dim Height As Integer = FreeImageAPI.FreeImage.GetHeight(dib32)
        Dim Bmp As New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
        Dim bmd As Imaging.BitmapData = Bmp.LockBits(New Rectangle(0, 0, Width, Height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim Row(Width * 4 - 1) As Byte
        ' Both keep a pixel as blue, green, red, alpha bytes, but FreeImage's rows run bottom-up.
        For y As Integer = 0 To Height - 1
            Runtime.InteropServices.Marshal.Copy(FreeImageAPI.FreeImage.GetScanLine(dib32, Height - 1 - y), Row, 0, Row.Length)
            Runtime.InteropServices.Marshal.Copy(Row, 0, New IntPtr(bmd.Scan0.ToInt64 + y * bmd.Stride), Row.Length)
        Next
        Bmp.UnlockBits(bmd)
        FreeImageAPI.FreeImage.Unload(dib32)
        Return Bmp
    End Function
End Class
