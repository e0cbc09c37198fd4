''' <summary>
''' Page operations on a TIFF on disk, deskew, auto-crop, the mouse selection and
''' saving. Pages are solid colours named by letter (Code: index = red + 2 green + 4 blue).
''' </summary>
Public Class EditingTests
    ''' <summary>
    ''' Magenta (255, 0, 255) is index 1 + 4 = 5, the M; white is 7, the W; black is 0, the K.
    ''' </summary>
    Private Const Code As String = "KRGYBMCW"
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "EditingTests")

    Shared Sub New()
        ' Runs once, before the first test. Wiping the folder keeps files from an earlier run from
        ' being read back as if a test had written them.
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>A 40 x 30 multi-page TIFF made by ImageMagick, one solid page per letter.</summary>
    Private Shared Function Tiff(ByVal name As String, ByVal letters As String) As String
        Dim file As String = Path.Combine(Dir, name & ".tif"), args As String = "-size 40x30"
        For Each c As Char In letters
            Dim i As Integer = Code.IndexOf(c)
            ' Bits 0, 1 and 2 of the index pick red, green and blue, so Y, index 3, becomes
            ' rgb(255,255,0).
            args &= String.Format(" xc:rgb({0},{1},{2})", (i And 1) * 255, (i >> 1 And 1) * 255, (i >> 2 And 1) * 255)
        Next
        ' Each xc: image becomes one page, and waiting for exit means the file is complete before
        ' the test reads it.
        Process.Start("convert", args & " -depth 8 -type TrueColor " & file).WaitForExit()
        Return file
    End Function

    Private Shared Function Letter(ByVal c As Color) As Char
        Return Code(If(c.R > 127, 1, 0) + If(c.G > 127, 2, 0) + If(c.B > 127, 4, 0))
    End Function

    Private Shared Function Load(ByVal file As String) As Bitmap
        ' A Bitmap opened on a path holds its file, so reading the bytes first leaves the file
        ' unlocked and the editor can rewrite it afterwards.
        Return New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file)))
    End Function

    ''' <summary>The file's pages as letters, read back through System.Drawing.</summary>
    Private Shared Function Pages(ByVal file As String) As String
        Dim s As String = ""
        Using b As Bitmap = Load(file)
            For i As Integer = 0 To b.GetFrameCount(Imaging.FrameDimension.Page) - 1
                b.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                s &= Letter(b.GetPixel(5, 5))
            Next
        End Using
        Return s
    End Function

    Private Shared Function Open(ByVal file As String) As ImgEdit.ImgEdit
        Dim ed As ImgEdit.ImgEdit = Behind.Editor()
        ed.FileName = file
        ed.View = True
        Return ed
    End Function

    ''' <summary>Shows b at zoom 1, painted, so it sits at (Px, Py) = the centring offsets.</summary>
    Private Shared Function Shown(ByVal b As Bitmap) As ImgEdit.ImgEdit
        Dim ed As ImgEdit.ImgEdit = Behind.Editor()
        ed.Display(b)
        ed.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        ed.Refresh()
        Return ed
    End Function

    ''' <summary>A 200 x 100 picture whose pixel (x, y) is the colour (x, y, 0).</summary>
    Private Shared Function Coded() As Bitmap
        Dim b As New Bitmap(200, 100)
        For x As Integer = 0 To 199
            For y As Integer = 0 To 99
                ' Pixel (20, 10) is colour (20, 10, 0), so a cropped image's corner shows where
                ' the crop began; both ranges stay under 256, as FromArgb requires.
                b.SetPixel(x, y, Color.FromArgb(x, y, 0))
            Next
        Next
        Return b
    End Function

    ''' <summary>The largest count of dark pixels in one row: high when the lines lie level.</summary>
    Private Shared Function Level(ByVal b As Bitmap) As Integer
        Dim best As Integer = 0
        For y As Integer = 0 To b.Height - 1
            Dim n As Integer = 0
            For x As Integer = 0 To b.Width - 1
                If b.GetPixel(x, y).G < 128 Then n += 1
            Next
            ' A 10-pixel bar 440 wide, tilted 3 degrees, crosses a row for about 10 / tan 3° ≈ 191
            ' pixels; once level, one row can hold all 440.
            best = Math.Max(best, n)
        Next
        Return best
    End Function

    ''' <summary>
    ''' MovePage(0, 2) calls FreeImage_MovePage(target 2, source 0), which (FreeImage 3.18) puts the
    ''' page at target before the page at source.
    ''' </summary>
    <Theory>
    <InlineData("Append", "RGBMY")>
    <InlineData("Insert", "RYMCGB")>
    <InlineData("Delete", "RB")>
    <InlineData("Move", "BRG")>
    Sub PageOperationsChangeTheTiffOnDisk(ByVal op As String, ByVal expected As String)
        ' Both files are rebuilt for each case; other is only a source and must come out
        ' unchanged.
        Dim file As String = Tiff("pages", "RGB"), other As String = Tiff("other", "CMY")
        Dim ed As ImgEdit.ImgEdit = Open(file)
        Select Case op
            Case "Append" : ed.AppendPage(other, 1, 2)
            ' The three pages of other go in at index 1 and read back as Y, M, C.
            Case "Insert" : ed.InsertPage(other, 0, 2, 1)
            Case "Delete" : ed.DeletePage(1)
            Case "Move" : ed.MovePage(0, 2)
        End Select
        ' These checks read the file on disk, so each operation must write its change to the TIFF
        ' at once.
        Assert.Equal(expected.Length, ed.GetPageCount(file))
        Assert.Equal(expected, Pages(file))
        Assert.Equal("CMY", Pages(other))
        ' Disposing the form the editor sits on disposes the editor too, as each test does at its
        ' end.
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub DeskewLevelsSkewedLines()
        Dim b As New Bitmap(600, 500)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
            g.TranslateTransform(300, 250)
            g.RotateTransform(3)
            For y As Integer = -160 To 160 Step 40
                g.FillRectangle(Brushes.Black, -220, y, 440, 10)
            Next
        End Using
        Dim ed As ImgEdit.ImgEdit = Shown(b)
        ed.DeskewImage()
        ' From about 191 dark pixels in a row, deskew must reach more than 382, so the bars must
        ' end nearly level.
        Assert.True(Level(ed.GetDisplayedImage()) > 2 * Level(b))
        ed.FindForm().Dispose()
    End Sub

    ' A block inside the page, one at its top left corner, and a blank page, which stays whole.
    <Theory>
    <InlineData(50, 40, 80, 60)>
    <InlineData(0, 0, 80, 60)>
    <InlineData(0, 0, 0, 0)>
    Sub AutoCropCutsTheWhiteMargin(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim b As New Bitmap(200, 150)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
            ' For (0, 0, 0, 0) nothing is drawn, so the page stays blank white.
            g.FillRectangle(Brushes.DarkBlue, x, y, w, h)
        End Using
        b.Save(Path.Combine(Dir, "crop.png"), Imaging.ImageFormat.Png)
        Dim ed As ImgEdit.ImgEdit = Open(Path.Combine(Dir, "crop.png"))
        Dim dpi As Single = ed.GetDisplayedImage().HorizontalResolution
        ed.AutoCropImage()
        Dim r As Bitmap = ed.GetDisplayedImage()
        ' A blank page keeps 200 x 150; otherwise the crop must fit the block exactly, including
        ' the case with no margin at top or left.
        Assert.Equal(If(w = 0, New Size(200, 150), New Size(w, h)), r.Size)
        Assert.Equal(dpi, r.HorizontalResolution)
        ' The block's colour in the bottom-right pixel shows no white was left at the right or
        ' bottom.
        Assert.Equal(If(w = 0, Color.White, Color.DarkBlue).ToArgb(), r.GetPixel(r.Width - 1, r.Height - 1).ToArgb())
        ed.FindForm().Dispose()
    End Sub

    ''' <summary>A left drag over image pixels (20,10)-(69,39): 50 x 30 with both ends.</summary>
    Private Shared Sub Drag(ByVal ed As ImgEdit.ImgEdit)
        ed.SetSelection = True
        Behind.Drag(ed, MouseButtons.Left, 20, 10, 69, 39)
    End Sub

    <Fact>
    Sub MouseSelectionCropsThatRegion()
        Dim ed As ImgEdit.ImgEdit = Shown(Coded())
        Drag(ed)
        ed.SetCropSelection = True
        ed.CropImage()
        Dim r As Bitmap = ed.GetDisplayedImage()
        Assert.Equal(New Size(50, 30), r.Size)
        ' The first pixel, (20, 10, 0), shows the crop began at the drag start; the last, (69, 39,
        ' 0), shows the end point is kept.
        Assert.Equal(Color.FromArgb(20, 10, 0), r.GetPixel(0, 0))
        Assert.Equal(Color.FromArgb(69, 39, 0), r.GetPixel(49, 29))
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub ClearSelectionWhitensJustTheSelection()
        Dim ed As ImgEdit.ImgEdit = Shown(Coded())
        Drag(ed)
        ed.ClearSelection()
        Dim r As Bitmap = ed.GetDisplayedImage()
        ' Inside the selection both corners turn W; outside, (19, 10, 0) and (70, 40, 0) have all
        ' channels under 128 and stay K.
        Assert.Equal("WWKK", Letter(r.GetPixel(20, 10)) & Letter(r.GetPixel(69, 39)) & Letter(r.GetPixel(19, 10)) & Letter(r.GetPixel(70, 40)))
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub RightClickCancelsTheSelectionOrRefits()
        Dim ed As ImgEdit.ImgEdit = Shown(Coded())
        Drag(ed)
        ' This right click drops the selection, so the crop after it finds none and leaves the
        ' image, and zoom 1, as they were.
        Behind.Mouse(ed, "Down", MouseButtons.Right, 5, 5)
        ed.SetCropSelection = True
        ed.CropImage()
        Assert.Equal(New Size(200, 100), ed.GetDisplayedImage().Size)
        Assert.Equal(New Size(200, 100), ed.AutoScrollMinSize)
        ' With no selection left, a right click refits instead, widening the scroll area past 300,
        ' a zoom above 1.5.
        Behind.Mouse(ed, "Down", MouseButtons.Right, 5, 5)
        Assert.True(ed.AutoScrollMinSize.Width > 300)
        ed.FindForm().Dispose()
    End Sub

    <Theory>
    <InlineData(ImgEdit.ImgEdit.OutputFormat.BMP)>
    <InlineData(ImgEdit.ImgEdit.OutputFormat.TIF)>
    <InlineData(ImgEdit.ImgEdit.OutputFormat.JPG)>
    <InlineData(ImgEdit.ImgEdit.OutputFormat.GIF)>
    <InlineData(ImgEdit.ImgEdit.OutputFormat.PNG)>
    Sub SavesInEachFormat(ByVal format As ImgEdit.ImgEdit.OutputFormat)
        Dim file As String = Path.Combine(Dir, "save." & format.ToString())
        Dim ed As ImgEdit.ImgEdit = Shown(Coded())
        ed.SaveImageAs(file, format, ImgEdit.ImgEdit.CompressionEnum.None)
        Using b As Bitmap = Load(file)
            Assert.Equal(New Size(200, 100), b.Size)
            Dim kinds() As Imaging.ImageFormat = {Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Tiff, Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Gif, Imaging.ImageFormat.Png}
            ' kinds is indexed by the format's numeric value; GUIDs are compared because two
            ' ImageFormat objects for one format need not be the same instance.
            Assert.Equal(kinds(format).Guid, b.RawFormat.Guid)
        End Using
        Assert.Equal(file, ed.FileName)
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub Ccitt4GivesOneBitAndLowerJpgQualityASmallerFile()
        Dim b As Bitmap = Coded()
        ' Making the right half white leaves the left half with every channel under 100, so it
        ' reads K and the right half W.
        Graphics.FromImage(b).FillRectangle(Brushes.White, 100, 0, 100, 100)
        Dim ed As ImgEdit.ImgEdit = Shown(b)
        Dim tif As String = Path.Combine(Dir, "g4.tif"), hi As String = Path.Combine(Dir, "hi.jpg"), lo As String = Path.Combine(Dir, "lo.jpg")
        ed.SaveImageAs(hi, ImgEdit.ImgEdit.OutputFormat.JPG, ImgEdit.ImgEdit.CompressionEnum.None, True, 95)
        ed.SaveImageAs(lo, ImgEdit.ImgEdit.OutputFormat.JPG, ImgEdit.ImgEdit.CompressionEnum.None, True, 10)
        Assert.True(New FileInfo(lo).Length < New FileInfo(hi).Length)
        ed.SaveImageAs(tif, ImgEdit.ImgEdit.OutputFormat.TIF, ImgEdit.ImgEdit.CompressionEnum.CCITT4)
        Using r As Bitmap = Load(tif)
            ' TIFF tags 258 and 259 are BitsPerSample and Compression; the first byte of each must
            ' be 1 and 4, CCITT Group 4.
            Assert.Equal("1 4", r.GetPropertyItem(258).Value(0) & " " & r.GetPropertyItem(259).Value(0))
            Assert.Equal("KW", Letter(r.GetPixel(10, 10)) & Letter(r.GetPixel(190, 90)))
        End Using
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub SavesTheSelectedPageOrAllPagesWithTheirEdits()
        Dim ed As ImgEdit.ImgEdit = Open(Tiff("multi", "RGB"))
        Dim progress As New List(Of String)
        ' Each event is kept as n:i; the single-page save must raise none, and the full save must
        ' raise 2:0, 2:1, 2:2 in order.
        AddHandler ed.SaveMultipageProgress, Sub(n As Integer, i As Integer) progress.Add(n & ":" & i)
        ed.NextPage()
        ' Inverting page 1, green, gives (255, 0, 255), the M.
        ed.Filter_Invert()
        Dim one As String = Path.Combine(Dir, "one.tif"), all As String = Path.Combine(Dir, "all.tif")
        ed.SaveImageAs(one, ImgEdit.ImgEdit.OutputFormat.TIF, ImgEdit.ImgEdit.CompressionEnum.None, True)
        Assert.Equal("M", Pages(one))
        Assert.Empty(progress)
        ' The full save keeps page 1's inversion between the unedited R and B.
        ed.SaveImageAs(all, ImgEdit.ImgEdit.OutputFormat.TIF, ImgEdit.ImgEdit.CompressionEnum.LZW)
        Assert.Equal("RMB", Pages(all))
        Assert.Equal({"2:0", "2:1", "2:2"}, progress)
        Assert.Equal(3, ed.Number_Pages)
        ed.FindForm().Dispose()
    End Sub
End Class
