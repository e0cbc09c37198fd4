Imports System.IO
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Net
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Manager

<System.ComponentModel.LicenseProvider(GetType(BarcodeReader.ImgBarcodesLicense))> _
Public Class BarcodeReader
    Inherits System.ComponentModel.Component

#Region " Component Designer generated code "

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        _License = LicenseManager.Validate(Me.GetType, Me)

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        If _License IsNot Nothing Then
            _License.Dispose()
            _License = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer.
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container

    End Sub

#End Region

#Region " BarcodeReader "


    Event Scan_Result(ByVal BarcodeType As String, ByVal Result As String)
    Event Scan_Finished(ByVal Success As Boolean)


    Public Enum Barcode_Type
        EAN13 = 0
        UPCA = 1
        ILV2OF5 = 2
        Code39 = 3
        Code11 = 4
        Code93 = 5
        EAN8 = 6
        Codabar = 7
        Code128 = 8
        Auto = 9
    End Enum

    Private Enum CompressionEnum
        None = 0
        CCITT3 = 1
        CCITT4 = 2
        LZW = 3
        JPG = 4
    End Enum

    Public Enum ScanDirection
        LeftToRight = 0
        RightToLeft = 1
        TopToBottom = 2
        BottomToTop = 3
        All = 4
    End Enum

    Dim NumberTypes As Integer = 8
    Dim NumberDirection As Integer = 0

    <Category("ImgBarcodes"), Description("Set the barcode type")> _
    Public Property BarcodeType() As Barcode_Type
        Get
            Return BarType
        End Get
        Set(ByVal value As Barcode_Type)
            BarType = value
        End Set
    End Property
    Dim BarType As Barcode_Type = Barcode_Type.Auto

    <Category("ImgBarcodes"), Description("Set the scan direction")> _
    Public Property BarcodeDirection() As ScanDirection
        Get
            Return Direction
        End Get
        Set(ByVal value As ScanDirection)
            Direction = value
        End Set
    End Property
    Dim Direction As ScanDirection = ScanDirection.LeftToRight


    <Category("ImgBarcodes"), Description("Stop on the first barcode result")> _
    Public WriteOnly Property StopOnFirstResult As Boolean
        Set(ByVal value As Boolean)
            StopOnResult = value
        End Set
    End Property
    Dim StopOnResult As Boolean = False

    Public Function ReadBarcodes(ByVal img As Bitmap) As Boolean
        If v_Init Then
            MsgBox("In Demo Mode the return result is limited to 3 caracters", MsgBoxStyle.Information, "ImgBarcodes")

        End If


        If img Is Nothing Then Return False

        Dim i As Integer
        Dim Barcode_Str As String
        Dim BitmapImage As Bitmap = Nothing
        BitmapImage = DirectCast(img.Clone(), Bitmap)
        Dim ConvertBitmap As Bitmap
        If img.PixelFormat <> PixelFormat.Format1bppIndexed Then
            ConvertBitmap = clsImgManager.Transform_1bpp(BitmapImage)
            BitmapImage = DirectCast(ConvertBitmap.Clone(), Bitmap)
            ConvertBitmap.Dispose()
            ConvertBitmap = Nothing
        End If
        If Direction = ScanDirection.BottomToTop Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.RightToLeft Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.TopToBottom Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.LeftToRight Then
            NumberDirection = 0
        End If
        If Direction = ScanDirection.All Then
            NumberDirection = 3
        End If
        i = 0
        Barcode_Str = ""
        For i = 0 To NumberDirection
            If Direction = ScanDirection.All Then
                BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            If BarType = Barcode_Type.Auto Then
                Dim c As Integer = 0
                Dim myType_Result As Barcode_Type = Barcode_Type.Auto
                For c = 0 To NumberTypes
                    myType_Result = c
                    Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(myType_Result, DefBarcode.BarcodeType)))
                    Try
                        myBarcodeScanner.Scan(BitmapImage)

                        For Each result As BarcodesResult In myBarcodeScanner.Result()

                            If v_Init Then
                                If result.Text.Length > 4 Then
                                    RaiseEvent Scan_Result(myType_Result.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                                Else
                                    RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                                End If
                            Else
                                RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                            End If
                            Barcode_Str = result.Text
                            If StopOnResult = True Then
                                RaiseEvent Scan_Finished(True)
                                Return True
                            End If
                        Next
                    Catch ex As Exception
                        Continue For
                    End Try
                Next
            Else
                Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(BarType, DefBarcode.BarcodeType)))
                Try
                    myBarcodeScanner.Scan(BitmapImage)
                    For Each result As BarcodesResult In myBarcodeScanner.Result()


                        If v_Init Then
                            If result.Text.Length > 4 Then
                                RaiseEvent Scan_Result(BarType.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                            Else
                                RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                            End If
                        Else
                            RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                        End If

                        Barcode_Str = result.Text
                        If StopOnResult = True Then
                            RaiseEvent Scan_Finished(True)
                            Return True
                        End If
                    Next
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next
        RaiseEvent Scan_Finished(True)
        Return Barcode_Str <> ""
    End Function
    Public Function ReadBarcodes(ByVal filename As String) As Boolean
        If v_Init Then
            MsgBox("In Demo Mode the return result is limited to 3 caracters", MsgBoxStyle.Information, "ImgBarcodes")

        End If
        If Not File.Exists(filename) Then Exit Function
        Dim InFile As New FileInfo(filename)
        If Not InFile.Exists Then Exit Function
        Dim objFS As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim nFileLen As Integer = System.Convert.ToInt32(objFS.Length)
        Dim byData(nFileLen) As Byte
        With objFS
            .Read(byData, 0, nFileLen)
            .Close()
            .Dispose()
        End With
        objFS = Nothing
        Dim objMS As New System.IO.MemoryStream(byData)
        Dim objImage As New Bitmap(objMS)
        objMS.Flush()
        If objImage Is Nothing Then Return False
        Dim BitmapImage As Bitmap = Nothing
        BitmapImage = DirectCast(objImage.Clone(), Bitmap)
        Dim ConvertBitmap As Bitmap
        If objImage.PixelFormat <> PixelFormat.Format1bppIndexed Then
            ConvertBitmap = clsImgManager.Transform_1bpp(objImage)
            BitmapImage.Dispose()
            BitmapImage = DirectCast(ConvertBitmap.Clone(), Bitmap)
            ConvertBitmap.Dispose()
            ConvertBitmap = Nothing
        End If
        If Direction = ScanDirection.BottomToTop Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.RightToLeft Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.TopToBottom Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.LeftToRight Then
            NumberDirection = 0
        End If
        If Direction = ScanDirection.All Then
            NumberDirection = 3
        End If
        Dim j As Integer
        Dim Barcode_Str As String
        j = 0
        Barcode_Str = ""
        For j = 0 To NumberDirection
            If Direction = ScanDirection.All Then
                BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            If BarType = Barcode_Type.Auto Then
                Dim c As Integer = 0
                Dim myType_Result As Barcode_Type = Barcode_Type.Auto
                For c = 0 To NumberTypes
                    myType_Result = c
                    Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(myType_Result, DefBarcode.BarcodeType)))
                    Try
                        myBarcodeScanner.Scan(BitmapImage)
                        For Each result As BarcodesResult In myBarcodeScanner.Result()

                            If v_Init Then
                                If result.Text.Length > 4 Then
                                    RaiseEvent Scan_Result(myType_Result.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                                Else
                                    RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                                End If
                            Else
                                RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                            End If

                            Barcode_Str = result.Text
                            If StopOnResult = True Then
                                RaiseEvent Scan_Finished(True)
                                Return True
                            End If
                        Next
                    Catch ex As Exception
                        Continue For
                    End Try
                Next
            Else
                Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(BarType, DefBarcode.BarcodeType)))
                Try
                    myBarcodeScanner.Scan(BitmapImage)
                    For Each result As BarcodesResult In myBarcodeScanner.Result()

                        If v_Init Then
                            If result.Text.Length > 4 Then
                                RaiseEvent Scan_Result(BarType.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                            Else
                                RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                            End If
                        Else
                            RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                        End If

                        Barcode_Str = result.Text
                        If StopOnResult = True Then
                            RaiseEvent Scan_Finished(True)
                            Return True
                        End If
                    Next
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next
        RaiseEvent Scan_Finished(True)
        Return Barcode_Str <> ""
    End Function

    Public Function ReadBarcodes_FromURL(ByVal url As String) As Boolean
        If v_Init Then
            MsgBox("In Demo Mode the return result is limited to 3 caracters", MsgBoxStyle.Information, "ImgBarcodes")

        End If
        Dim i As Integer
        Dim Barcode_Str As String
        Dim objImage As Bitmap = BarcodeReader.GetBitmapFromUri(url)
        If objImage Is Nothing Then Return False
        Dim BitmapImage As Bitmap = Nothing
        BitmapImage = DirectCast(objImage.Clone(), Bitmap)
        Dim ConvertBitmap As Bitmap
        If objImage.PixelFormat <> PixelFormat.Format1bppIndexed Then
            ConvertBitmap = clsImgManager.Transform_1bpp(objImage)
            BitmapImage.Dispose()
            BitmapImage = DirectCast(ConvertBitmap.Clone(), Bitmap)
            ConvertBitmap.Dispose()
            ConvertBitmap = Nothing
        End If
        If Direction = ScanDirection.BottomToTop Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.RightToLeft Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.TopToBottom Then
            BitmapImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
            BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            NumberDirection = 0
        End If
        If Direction = ScanDirection.LeftToRight Then
            NumberDirection = 0
        End If
        If Direction = ScanDirection.All Then
            NumberDirection = 3
        End If
        i = 0
        Barcode_Str = ""
        For i = 0 To NumberDirection
            If Direction = ScanDirection.All Then
                BitmapImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            If BarType = Barcode_Type.Auto Then
                Dim c As Integer = 0
                Dim myType_Result As Barcode_Type = Barcode_Type.Auto
                For c = 0 To NumberTypes
                    myType_Result = c
                    Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(myType_Result, DefBarcode.BarcodeType)))
                    Try
                        myBarcodeScanner.Scan(BitmapImage)
                        For Each result As BarcodesResult In myBarcodeScanner.Result()

                            If v_Init Then
                                If result.Text.Length > 4 Then
                                    RaiseEvent Scan_Result(myType_Result.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                                Else
                                    RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                                End If
                            Else
                                RaiseEvent Scan_Result(myType_Result.ToString, result.Text + vbNewLine)
                            End If

                            Barcode_Str = result.Text
                            If StopOnResult = True Then
                                RaiseEvent Scan_Finished(True)
                                Return True
                            End If
                        Next
                    Catch ex As Exception
                        Continue For
                    End Try
                Next
            Else

                Dim myBarcodeScanner As BarcodeScanner = New BarcodeScanner(New DefBarcode(CType(BarType, DefBarcode.BarcodeType)))
                Try
                    myBarcodeScanner.Scan(BitmapImage)
                    For Each result As BarcodesResult In myBarcodeScanner.Result()

                        If v_Init Then
                            If result.Text.Length > 4 Then
                                RaiseEvent Scan_Result(BarType.ToString, Mid(result.Text, 1, 3) + vbNewLine)
                            Else
                                RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                            End If
                        Else
                            RaiseEvent Scan_Result(BarType.ToString, result.Text + vbNewLine)
                        End If

                        Barcode_Str = result.Text
                        If StopOnResult = True Then
                            RaiseEvent Scan_Finished(True)
                            Return True
                        End If
                    Next
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next
        RaiseEvent Scan_Finished(True)
        Return Barcode_Str <> ""
    End Function

#End Region


#Region " Functions "

    Dim _License As System.ComponentModel.License = Nothing
    Friend Shared v_Init As Boolean = False

    Public Shared Function GetBitmapFromUri(ByVal uri As String) As Bitmap
        Try
            Dim myUri As Uri = New Uri(uri)
            Return GetBitmapFromUri(myUri)
        Catch ex As ArgumentNullException
            Throw New WebImgEditException("Parameter 'uri' is null", ex)
        Catch ex As UriFormatException
            Throw New WebImgEditException(String.Format("Parameter 'uri' is malformed: {0}", ex.Message), ex)
        End Try
    End Function

    Public Shared Function GetBitmapFromUri( _
                                    ByVal uri As Uri) As Bitmap
        Return GetBitmapFromUri(uri, 10000)
    End Function


    Public Shared Function GetBitmapFromUri(ByVal uri As String, ByVal timeoutMs As Integer) As Bitmap
        Try
            Dim myUri As Uri = New Uri(uri)
            Return GetBitmapFromUri(myUri, timeoutMs)
        Catch ex As ArgumentNullException
            Throw New WebImgEditException("Parameter 'uri' is null", ex)
        Catch ex As UriFormatException
            Throw New WebImgEditException(String.Format("Parameter 'uri' is malformed: {0}", ex.Message), ex)
        End Try
    End Function


    ' This function downloads an image from the web, given the URL to the image
    Public Shared Function GetBitmapFromUri(ByVal uri As Uri, ByVal timeoutMs As Integer) As Bitmap
        Dim img As Bitmap = Nothing
        Try
            ' Initialize the WebRequest to the URL of the image
            Dim getImgRequest As WebRequest = WebRequest.Create(uri)
            getImgRequest.Timeout = timeoutMs

            ' Get the response
            Dim getImgResponse As WebResponse = getImgRequest.GetResponse()

            ' Check that the MIME type is a recognized image type
            If Array.IndexOf(clsImgManager.supportedMimeTypes, getImgResponse.ContentType) = -1 Then
                Dim mimeType As String = getImgResponse.ContentType
                getImgResponse.Close()

                Throw New WebImgEditException( _
                    String.Format("The image at the URL you provided is in an unsupported format ({0}). Uploaded images must be in either JPEG, GIF, BMP, TIFF, PNG, or WMF formats.", mimeType), _
                    New NotSupportedException(String.Format("MIME type '{0}' is not a recognized image type", mimeType)))
            Else
                ' Good MIME type, download the image
                Try
                    img = New Bitmap(getImgResponse.GetResponseStream())
                Finally
                    ' Close the image stream
                    getImgResponse.Close()
                End Try

                ' Return the Bitmap
                Return img
            End If
        Catch ex As UriFormatException
            Throw New WebImgEditException("The URL you entered is not valid. Please enter a valid URL, of the form http://servername.com/folder/image.gif", ex)
        Catch ex As System.Net.WebException
            Dim message As String

            If ex.Status = System.Net.WebExceptionStatus.ConnectFailure Then
                message = "Connect failure"
            ElseIf ex.Status = System.Net.WebExceptionStatus.ConnectionClosed Then
                message = "Connection closed prematurely"
            ElseIf ex.Status = System.Net.WebExceptionStatus.KeepAliveFailure Then
                message = "Connection closed in spite of keep-alives"
            ElseIf ex.Status = System.Net.WebExceptionStatus.NameResolutionFailure Then
                message = "Unable to resolve server name. Double-check the URL for errors"
            ElseIf ex.Status = System.Net.WebExceptionStatus.ProtocolError Then
                message = "Protocol-level error. The server may have reported an error like 404 (file not found) or 403 (access denied), or some other similar error"
            ElseIf ex.Status = System.Net.WebExceptionStatus.ReceiveFailure Then
                message = "The server did not send a complete response"
            ElseIf ex.Status = System.Net.WebExceptionStatus.SendFailure Then
                message = "The complete request could not be sent to the server"
            ElseIf ex.Status = System.Net.WebExceptionStatus.ServerProtocolViolation Then
                message = "The server response was not a valid HTTP response"
            ElseIf ex.Status = System.Net.WebExceptionStatus.Timeout Then
                message = "The server did not respond quickly enough. The server may be down or overloaded. Try again later"
            Else
                message = ex.Status.ToString()
            End If

            Throw New WebImgEditException(String.Format("An error occurred while communicating with the server at the URL you provided. {0}.", message), ex)
        Catch ex As WebImgEditException
            Throw ex
        Catch ex As Exception
            Throw New WebImgEditException(String.Format("An error ocurred while retrieving the image from the URL you provided: {0}", ex.Message), ex)
        End Try
    End Function

    Public Class WebImgEditException
        Inherits Exception

        Public Sub New(ByVal msg As String, ByVal innerException As Exception)
            MyBase.New(msg, innerException)
        End Sub

    End Class

#End Region


#Region " Licensing "

    Friend Class ImgBarcodesLicense
        Inherits LicenseProvider

        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
            Dim sSavedLicenseKey As String = String.Empty

            If context.UsageMode = LicenseUsageMode.Runtime Then
                ' Runtime.

                ' Try to get a runtime license.
                sSavedLicenseKey = context.GetSavedLicenseKey(type, Nothing)
            Else
                ' Get By REGISTRY

                Try
                    Dim HMain As String = "SOFTWARE"
                    Dim SubKey As String = "Pixel Component\ImgBarcodes"
                    Dim hLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(HMain, False)
                    Dim hAxis As Microsoft.Win32.RegistryKey = hLM.OpenSubKey(SubKey)
                    If Not (hAxis Is Nothing) Then
                        sSavedLicenseKey = CStr(hAxis.GetValue("Key", ""))
                        context.SetSavedLicenseKey(type, sSavedLicenseKey)
                    End If
                    hAxis.Close()
                    hLM.Close()
                Catch ex As Exception
                    Throw New LicenseException(type)
                End Try
                ' Design-time license.
            End If

            If ((sSavedLicenseKey.Length < 1) And (Not allowExceptions)) Then
                Throw New LicenseException(type)
            End If

            ' Validate license key and create license class.

            If IsKeyValid(sSavedLicenseKey, context.UsageMode) Then
                Return New BarcodesLicense(sSavedLicenseKey)
            Else
                Throw New LicenseException(type)
            End If
        End Function

        Protected Function IsKeyValid(ByVal sCheckKey As String, ByVal LicenseType As LicenseUsageMode) As Boolean
            Dim cs As System.Security.Cryptography.CryptoStream
            Dim kk As System.Security.Cryptography.TripleDESCryptoServiceProvider
            Dim ms As System.IO.MemoryStream
            Dim pdb As System.Security.Cryptography.PasswordDeriveBytes
            Dim sPassword As String
            Dim FirstLetter As String = Mid(Application.StartupPath, 1, 2)

            Dim KeySerial() As Byte
            Dim Data As String
            Dim StringBytes() As Byte
            Dim vol As String = ""

            sPassword = "LICENSE_PASSWORD_PLACEHOLDER"
            If LicenseType = LicenseUsageMode.Designtime Then
                Dim disk As Management.ManagementObject = New Management.ManagementObject("win32_logicaldisk.deviceid=""" & FirstLetter & """")
                disk.Get()
                Dim disk_VolumeName As String = CStr(disk.Properties("VolumeSerialNumber").Value)
                vol = disk_VolumeName
            End If
            kk = New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            kk.IV = New Byte(7) {}
            pdb = New System.Security.Cryptography.PasswordDeriveBytes(sPassword, New Byte(-1) {})
            kk.Key = pdb.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})
            KeySerial = System.Convert.FromBase64String(sCheckKey)
            ms = New System.IO.MemoryStream(sCheckKey.Length)
            cs = New System.Security.Cryptography.CryptoStream(ms, kk.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(KeySerial, 0, KeySerial.Length)
            cs.FlushFinalBlock()
            ReDim StringBytes(CInt(ms.Length - 1))
            ms.Position = 0
            ms.Read(StringBytes, 0, CInt(ms.Length))
            cs.Close()
            Data = ""
            Data = System.Text.Encoding.UTF8.GetString(StringBytes)

            If LicenseType = LicenseUsageMode.Designtime Then
                If Data = "IMGDEMOCOMPONENTBARCODES" Then

                    If clsImgManager.RegCode = "Error" Then
                        Dim i As Integer = 0
                        Dim RG As String = ""
                        For i = 1 To vol.Length
                            If i = vol.Length Then
                                RG = RG & Asc(Mid(vol, i, 1))
                            Else
                                RG = RG & Asc(Mid(vol, i, 1)) & "-"
                            End If
                        Next
                        clsImgManager.RegCode = RG
                    End If
                    v_Init = True
                    If clsImgManager.RegVisible = False Then
                        Dim myfrmRegistration As New frmRegistration
                        myfrmRegistration.ShowDialog()
                    End If
                    Return True
                ElseIf Data = "IMG" & vol & "BARCODES" Then
                    Return True
                Else
                    Return False
                End If
            Else
                If Data = "IMGDEMOCOMPONENTBARCODES" Then
                    v_Init = True
                    Return True
                ElseIf Mid$(Data, 1, 3) = "IMG" And Right$(Data, 8) = "BARCODES" Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

    End Class

    Friend Class BarcodesLicense
        Inherits License

        Private sSoftwareKey As String = String.Empty

        Public Sub New(ByVal sValidKey As String)
            sSoftwareKey = sValidKey
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return sSoftwareKey
            End Get
        End Property

        Public Overrides Sub Dispose()
            ' No unmanaged resources to release.
        End Sub

    End Class

#End Region

End Class
