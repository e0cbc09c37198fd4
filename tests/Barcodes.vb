Imports ImgBarcodes

Public Class BarcodeTests
    Const ZintCode39 As Integer = 8, ZintCode128 As Integer = 20
    Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "barcodetests")

    ' Draws a symbol with zint and puts a white border round it; returns the PNG file.
    Shared Function Draw(zintType As Integer, data As String, Optional border As Integer = 40) As String
        Directory.CreateDirectory(Dir)
        Dim raw As String = Path.Combine(Dir, "raw.png"), png As String = Path.Combine(Dir, zintType & "_" & data & "_" & border & ".png")
        Run("zint", "-b " & zintType & " --notext -d """ & data & """ -o """ & raw & """")
        Run("convert", """" & raw & """ -bordercolor white -border " & border & " -type TrueColor PNG24:""" & png & """")
        Return png
    End Function

    Shared Sub Run(exe As String, args As String)
        Dim p As Process = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    ' One read's events in order, each Scan_Result as "type:text", then "Finished", then what the read returned.
    Shared Function Scan(r As BarcodeReader, read As Func(Of Boolean)) As String()
        Dim got As New List(Of String)
        AddHandler r.Scan_Result, Sub(t, s) got.Add(t & ":" & s)
        AddHandler r.Scan_Finished, Sub(ok) got.Add("Finished")
        got.Add(read().ToString())
        Return got.ToArray()
    End Function

    Shared Function Found(result As String) As String()
        Return {result & vbNewLine, "Finished", "True"}
    End Function

    Shared Function Reader(type As BarcodeReader.Barcode_Type, Optional direction As BarcodeReader.ScanDirection = BarcodeReader.ScanDirection.LeftToRight) As BarcodeReader
        Dim r As BarcodeReader = Behind.Reader()
        r.BarcodeType = type
        r.BarcodeDirection = direction
        Return r
    End Function

    <Fact>
    Sub LicenceRefusesWithoutKey()
        Assert.ThrowsAny(Of Exception)(Function() New BarcodeReader())
    End Sub

    ' zint adds the check digits of EAN, UPC-A, Code 11 and Code 93; the reader returns them.
    <Theory>
    <InlineData(BarcodeReader.Barcode_Type.EAN13, 13, "590123412345", "5901234123457")>
    <InlineData(BarcodeReader.Barcode_Type.UPCA, 34, "01234567890", "012345678905")>
    <InlineData(BarcodeReader.Barcode_Type.ILV2OF5, 3, "123456", "123456")>
    <InlineData(BarcodeReader.Barcode_Type.Code39, 8, "CODE 39", "CODE 39")>
    <InlineData(BarcodeReader.Barcode_Type.Code11, 1, "123-45", "123-4552")>
    <InlineData(BarcodeReader.Barcode_Type.Code93, 25, "CODE93", "CODE93PV")>
    <InlineData(BarcodeReader.Barcode_Type.EAN8, 13, "1234567", "12345670")>
    <InlineData(BarcodeReader.Barcode_Type.Codabar, 18, "A12+34B", "A12+34B")>
    <InlineData(BarcodeReader.Barcode_Type.Code128, 20, "Code128", "Code128")>
    Sub ReadsEachTypeAndAuto(type As BarcodeReader.Barcode_Type, zintType As Integer, data As String, expected As String)
        Dim img As New Bitmap(Draw(zintType, data))
        Dim r As BarcodeReader = Reader(type), auto As BarcodeReader = Behind.Reader()
        Assert.Equal(Found(type.ToString() & ":" & expected), Scan(r, Function() r.ReadBarcodes(img)))
        Assert.Equal(Found(type.ToString() & ":" & expected), Scan(auto, Function() auto.ReadBarcodes(img)))
    End Sub

    <Theory>
    <InlineData(RotateFlipType.Rotate90FlipNone, BarcodeReader.ScanDirection.TopToBottom)>
    <InlineData(RotateFlipType.Rotate270FlipNone, BarcodeReader.ScanDirection.BottomToTop)>
    <InlineData(RotateFlipType.Rotate180FlipNone, BarcodeReader.ScanDirection.RightToLeft)>
    <InlineData(RotateFlipType.Rotate90FlipNone, BarcodeReader.ScanDirection.All)>
    Sub ReadsRotated(rotation As RotateFlipType, direction As BarcodeReader.ScanDirection)
        Dim img As New Bitmap(Draw(ZintCode39, "ROTATED"))
        img.RotateFlip(rotation)
        Dim r As BarcodeReader = Reader(BarcodeReader.Barcode_Type.Code39, direction)
        Assert.Equal(Found("Code39:ROTATED"), Scan(r, Function() r.ReadBarcodes(img)))
    End Sub

    ' Auto tries the types in order, so of a Code 39 above a Code 128 the Code 39 comes first.
    <Fact>
    Sub StopOnFirstResultEndsTheRead()
        Dim both As String = Path.Combine(Dir, "both.png")
        Run("convert", Draw(ZintCode39, "FIRST") & " " & Draw(ZintCode128, "second") & " -append " & both)
        Dim r As BarcodeReader = Behind.Reader()
        Assert.Equal({"Code39:FIRST" & vbNewLine, "Code128:second" & vbNewLine, "Finished", "True"}, Scan(r, Function() r.ReadBarcodes(New Bitmap(both))))
        Dim once As BarcodeReader = Behind.Reader()
        once.StopOnFirstResult = True
        Assert.Equal(Found("Code39:FIRST"), Scan(once, Function() once.ReadBarcodes(New Bitmap(both))))
    End Sub

    <Fact>
    Sub ReadsFromFile()
        Dim r As BarcodeReader = Reader(BarcodeReader.Barcode_Type.Code39)
        Assert.Equal(Found("Code39:FILE"), Scan(r, Function() r.ReadBarcodes(Draw(ZintCode39, "FILE"))))
    End Sub

    <Fact>
    Sub MissingFileReadsNothing()
        Dim r As BarcodeReader = Behind.Reader()
        Assert.Equal({"False"}, Scan(r, Function() r.ReadBarcodes(Path.Combine(Dir, "missing.png"))))
    End Sub

    ' Answers one request on 127.0.0.1 with the given type and body, then stops; returns its URL.
    Shared Function Serve(contentType As String, body As Byte()) As String
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Task.Run(Sub()
                     Using c As TcpClient = l.AcceptTcpClient(), s As NetworkStream = c.GetStream()
                         Dim request As New StreamReader(s)
                         Do While request.ReadLine() <> ""
                         Loop
                         Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: " & contentType & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf)
                         s.Write(head, 0, head.Length)
                         s.Write(body, 0, body.Length)
                     End Using
                     l.Stop()
                 End Sub)
        Return "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/barcode.png"
    End Function

    <Fact>
    Sub ReadsFromUrl()
        Dim r As BarcodeReader = Reader(BarcodeReader.Barcode_Type.Code39)
        Dim url As String = Serve("image/png", File.ReadAllBytes(Draw(ZintCode39, "URL")))
        Assert.Equal(Found("Code39:URL"), Scan(r, Function() r.ReadBarcodes_FromURL(url)))
    End Sub

    <Fact>
    Sub UrlOfUnsupportedTypeIsRefused()
        Dim r As BarcodeReader = Behind.Reader()
        Dim url As String = Serve("text/html", Encoding.ASCII.GetBytes("<html></html>"))
        Dim ex = Assert.Throws(Of BarcodeReader.WebImgEditException)(Function() r.ReadBarcodes_FromURL(url))
        Assert.Contains("(text/html)", ex.Message)
    End Sub

    <Fact>
    Sub RegistrationFormShowsRegCode()
        clsImgManager.RegCode = "49-50-51"
        Try
            Using f As New frmRegistration()
                f.Show()
                Application.DoEvents()
                Assert.Contains(f.Controls.Cast(Of Control)(), Function(c) c.Text.Contains(clsImgManager.RegCode))
                f.Close()
            End Using
        Finally
            clsImgManager.RegCode = "Error"
        End Try
    End Sub

    ' Before and after the bars a white run of at least twice the wide bar (4 px here) is needed.
    <Theory>
    <InlineData(7, False)>
    <InlineData(8, True)>
    Sub NeedsQuietZones(border As Integer, reads As Boolean)
        Dim r As BarcodeReader = Reader(BarcodeReader.Barcode_Type.Code39)
        Dim img As New Bitmap(Draw(ZintCode39, "QUIET", border))
        Assert.Equal(If(reads, Found("Code39:QUIET"), {"Finished", "False"}), Scan(r, Function() r.ReadBarcodes(img)))
    End Sub

    ' A text must be read on at least MinHeight (2) rows to count.
    <Theory>
    <InlineData(1, False)>
    <InlineData(2, True)>
    Sub NeedsMinHeight(rows As Integer, reads As Boolean)
        Dim r As BarcodeReader = Reader(BarcodeReader.Barcode_Type.Code39)
        Dim full As New Bitmap(Draw(ZintCode39, "TALL"))
        Dim img As Bitmap = full.Clone(New Rectangle(0, full.Height \ 2, full.Width, rows), full.PixelFormat)
        Assert.Equal(If(reads, Found("Code39:TALL"), {"Finished", "False"}), Scan(r, Function() r.ReadBarcodes(img)))
    End Sub
End Class
