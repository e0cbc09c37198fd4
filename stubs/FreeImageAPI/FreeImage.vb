' Stand-in for FreeImage's .NET wrapper (FreeImageAPI), which no package registry serves. It
' declares only the members this project calls and hands each one to Debian's libfreeimage.so.3
' (package libfreeimage3; Mono finds it by that name, without a dllmap). Callers hold FreeImage's
' bitmaps and multi-page bitmaps as UInteger handles, so the native pointers are kept in a table
' under UInteger ids; 0 stands for a failure.

''' <summary>
''' FreeImage's own format numbers.
''' </summary>
Public Enum FREE_IMAGE_FORMAT
    FIF_TIFF = 18
End Enum

Public Enum FREE_IMAGE_LOAD_FLAGS
    [DEFAULT] = 0
End Enum

''' <summary>
''' FreeImage's TIFF save flags, which choose the compression.
''' </summary>
Public Enum FREE_IMAGE_SAVE_FLAGS
    TIFF_PACKBITS = &H100
    TIFF_NONE = &H800
    TIFF_CCITTFAX3 = &H1000
    TIFF_CCITTFAX4 = &H2000
    TIFF_LZW = &H4000
    TIFF_JPEG = &H8000
End Enum

Public NotInheritable Class FreeImage
    Private Const FreeImageLib As String = "libfreeimage.so.3"

    Private Shared Natives As New Dictionary(Of UInteger, IntPtr)
    Private Shared LastId As UInteger = 0

    Private Shared Function ToId(ByVal native As IntPtr) As UInteger
        If native = IntPtr.Zero Then Return 0
        LastId += 1UI
        Natives(LastId) = native
        Return LastId
    End Function

    Private Shared Function ToNative(ByVal id As UInteger) As IntPtr
        Dim native As IntPtr = IntPtr.Zero
        Natives.TryGetValue(id, native)
        Return native
    End Function

    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetFileType(ByVal filename As String, ByVal size As Integer) As FREE_IMAGE_FORMAT
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_OpenMultiBitmap(ByVal fif As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal create_new As Boolean, ByVal read_only As Boolean, ByVal keep_cache_in_memory As Boolean, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_CloseMultiBitmap(ByVal bitmap As IntPtr, ByVal flags As Integer) As Boolean
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetPageCount(ByVal bitmap As IntPtr) As Integer
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_LockPage(ByVal bitmap As IntPtr, ByVal page As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_UnlockPage(ByVal bitmap As IntPtr, ByVal data As IntPtr, ByVal changed As Boolean)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_AppendPage(ByVal bitmap As IntPtr, ByVal data As IntPtr)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_InsertPage(ByVal bitmap As IntPtr, ByVal page As Integer, ByVal data As IntPtr)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_DeletePage(ByVal bitmap As IntPtr, ByVal page As Integer)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_MovePage(ByVal bitmap As IntPtr, ByVal target As Integer, ByVal source As Integer) As Boolean
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_Load(ByVal fif As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_Unload(ByVal dib As IntPtr)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_ConvertTo32Bits(ByVal dib As IntPtr) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_ConvertFromRawBits(ByVal bits As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal pitch As Integer, ByVal bpp As UInteger, ByVal red_mask As UInteger, ByVal green_mask As UInteger, ByVal blue_mask As UInteger, ByVal topdown As Boolean) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetWidth(ByVal dib As IntPtr) As UInteger
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetHeight(ByVal dib As IntPtr) As UInteger
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetScanLine(ByVal dib As IntPtr, ByVal scanline As Integer) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Function FreeImage_GetPalette(ByVal dib As IntPtr) As IntPtr
    End Function
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_SetDotsPerMeterX(ByVal dib As IntPtr, ByVal res As UInteger)
    End Sub
    <DllImport(FreeImageLib)> Private Shared Sub FreeImage_SetDotsPerMeterY(ByVal dib As IntPtr, ByVal res As UInteger)
    End Sub

    Public Shared Function GetFileType(ByVal filename As String, ByVal size As Integer) As FREE_IMAGE_FORMAT
        Return FreeImage_GetFileType(filename, size)
    End Function

    Public Shared Function OpenMultiBitmap(ByVal fif As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal create_new As Boolean, ByVal read_only As Boolean, ByVal keep_cache_in_memory As Boolean, ByVal flags As FREE_IMAGE_LOAD_FLAGS) As UInteger
        Return ToId(FreeImage_OpenMultiBitmap(fif, filename, create_new, read_only, keep_cache_in_memory, flags))
    End Function

    ''' <summary>
    ''' Writes the changes (with flags as save flags) and frees the multi-page bitmap.
    ''' </summary>
    Public Shared Function CloseMultiBitmap(ByVal bitmap As UInteger, ByVal flags As FREE_IMAGE_SAVE_FLAGS) As Boolean
        Dim native As IntPtr = ToNative(bitmap)
        Natives.Remove(bitmap)
        Return FreeImage_CloseMultiBitmap(native, flags)
    End Function

    Public Shared Function GetPageCount(ByVal bitmap As UInteger) As Integer
        Return FreeImage_GetPageCount(ToNative(bitmap))
    End Function

    Public Shared Function LockPage(ByVal bitmap As UInteger, ByVal page As Integer) As UInteger
        Return ToId(FreeImage_LockPage(ToNative(bitmap), page))
    End Function

    Public Shared Sub UnlockPage(ByVal bitmap As UInteger, ByVal page As UInteger, ByVal changed As Boolean)
        FreeImage_UnlockPage(ToNative(bitmap), ToNative(page), changed)
        Natives.Remove(page)
    End Sub

    Public Shared Sub AppendPage(ByVal bitmap As UInteger, ByVal data As UInteger)
        FreeImage_AppendPage(ToNative(bitmap), ToNative(data))
    End Sub

    Public Shared Sub InsertPage(ByVal bitmap As UInteger, ByVal page As Integer, ByVal data As UInteger)
        FreeImage_InsertPage(ToNative(bitmap), page, ToNative(data))
    End Sub

    Public Shared Sub DeletePage(ByVal bitmap As UInteger, ByVal page As Integer)
        FreeImage_DeletePage(ToNative(bitmap), page)
    End Sub

    ''' <summary>
    ''' FreeImage_MovePage as Debian builds it: the page at target goes to just before the page at source.
    ''' </summary>
    Public Shared Function MovePage(ByVal bitmap As UInteger, ByVal target As Integer, ByVal source As Integer) As Boolean
        Return FreeImage_MovePage(ToNative(bitmap), target, source)
    End Function

    Public Shared Function Load(ByVal fif As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal flags As FREE_IMAGE_LOAD_FLAGS) As UInteger
        Return ToId(FreeImage_Load(fif, filename, flags))
    End Function

    Public Shared Sub Unload(ByVal dib As UInteger)
        FreeImage_Unload(ToNative(dib))
        Natives.Remove(dib)
    End Sub

    Public Shared Function ConvertTo32Bits(ByVal dib As UInteger) As UInteger
        Return ToId(FreeImage_ConvertTo32Bits(ToNative(dib)))
    End Function

    ''' <summary>
    ''' A new bitmap holding a copy of the pixel rows at bits, each pitch bytes long.
    ''' </summary>
    Public Shared Function ConvertFromRawBits(ByVal bits As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal pitch As Integer, ByVal bpp As UInteger, ByVal red_mask As UInteger, ByVal green_mask As UInteger, ByVal blue_mask As UInteger, ByVal topdown As Boolean) As UInteger
        Return ToId(FreeImage_ConvertFromRawBits(bits, width, height, pitch, bpp, red_mask, green_mask, blue_mask, topdown))
    End Function

    Public Shared Function GetWidth(ByVal dib As UInteger) As UInteger
        Return FreeImage_GetWidth(ToNative(dib))
    End Function

    Public Shared Function GetHeight(ByVal dib As UInteger) As UInteger
        Return FreeImage_GetHeight(ToNative(dib))
    End Function

    ''' <summary>
    ''' The start of a pixel row; FreeImage keeps rows bottom-up, so row 0 is the bottom one.
    ''' </summary>
    Public Shared Function GetScanLine(ByVal dib As UInteger, ByVal scanline As Integer) As IntPtr
        Return FreeImage_GetScanLine(ToNative(dib), scanline)
    End Function

    ''' <summary>
    ''' The palette's entries, 4 bytes each: blue, green, red, reserved.
    ''' </summary>
    Public Shared Function GetPalette(ByVal dib As UInteger) As IntPtr
        Return FreeImage_GetPalette(ToNative(dib))
    End Function

    Public Shared Sub SetDotsPerMeterX(ByVal dib As UInteger, ByVal res As UInteger)
        FreeImage_SetDotsPerMeterX(ToNative(dib), res)
    End Sub

    Public Shared Sub SetDotsPerMeterY(ByVal dib As UInteger, ByVal res As UInteger)
        FreeImage_SetDotsPerMeterY(ToNative(dib), res)
    End Sub
End Class
