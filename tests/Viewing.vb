Public Class ViewingTests
    Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ViewingTests")

    ' A w x h bitmap in colour c with a red 10 x 10 block at its top-left corner.
    Shared Function Marked(w As Integer, h As Integer, c As Color) As Bitmap
        Dim b As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
            g.FillRectangle(Brushes.Red, 0, 0, 10, 10)
        End Using
        Return b
    End Function

    ' Writes the pages as PNG and, for another kind, turns them into one file with ImageMagick; a kind
    ' is an extension, with an ImageMagick format before it where that matters ("PNG8:png").
    Shared Function MakeFile(kind As String, ParamArray pages() As Bitmap) As String
        Dim ext As String = kind.Substring(kind.IndexOf(":") + 1)
        Directory.CreateDirectory(Dir)
        Dim names As String = ""
        For i As Integer = 0 To pages.Length - 1
            Dim png As String = Path.Combine(Dir, "p" & i & ".png")
            pages(i).Save(png, Imaging.ImageFormat.Png)
            names &= """" & png & """ "
        Next
        Dim file As String = Path.Combine(Dir, "view." & ext)
        If kind = "png" Then Return Path.Combine(Dir, "p0.png")
        Dim p As Process = Process.Start(New ProcessStartInfo("convert", names & If(ext = "tga", "-orient TopLeft ", "") & """" & kind.Remove(kind.Length - ext.Length) & file & """") With {.UseShellExecute = False})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Return file
    End Function

    Shared Function Tiff() As String
        Return MakeFile("tif", Marked(120, 80, Color.Blue), Marked(60, 40, Color.Lime), Marked(90, 30, Color.Yellow))
    End Function

    Shared Sub Near(expected As Color, actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) < 40 And Math.Abs(CInt(expected.G) - actual.G) < 40 And Math.Abs(CInt(expected.B) - actual.B) < 40, expected.ToString() & " <> " & actual.ToString())
    End Sub

    ' What the control paints.
    Shared Function Painted(ed As ImgEdit.ImgEdit) As Bitmap
        Dim b As New Bitmap(ed.Width, ed.Height)
        ed.DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
        Return b
    End Function

    Shared Function Loaded(file As String) As ImgEdit.ImgEdit
        Dim ed = Behind.Editor()
        ed.FileName = file
        ed.View = True
        Application.DoEvents()
        Return ed
    End Function

    <Fact>
    Sub LicenceRefusesWithoutKey()
        Assert.ThrowsAny(Of Exception)(Function() New ImgEdit.ImgEdit())
    End Sub

    ' PNG, JPEG and TIFF through System.Drawing, TGA through FIManager; all fitted (BestFit) and painted
    ' centred: zoom min(400/130, 300/90), so the image spans x 16..385, y 27..273. Number_Pages is 0
    ' for a single page.
    <Theory>
    <InlineData("png", 0)>
    <InlineData("jpg", 0)>
    <InlineData("tif", 3)>
    <InlineData("tga", 0)>
    Sub ViewLoadsAndPaints(ext As String, pages As Integer)
        Dim ed = Loaded(If(ext = "tif", Tiff(), MakeFile(ext, Marked(120, 80, Color.Blue))))
        Dim shown As Bitmap = ed.GetDisplayedImage()
        Assert.Equal(New Size(120, 80), shown.Size)
        Assert.Equal(pages, ed.Number_Pages)
        Near(Color.Red, shown.GetPixel(3, 3))
        Near(Color.Blue, shown.GetPixel(60, 40))
        Dim z As Single = Math.Min(400 / 130.0F, 300 / 90.0F)
        Assert.Equal(New Size(CInt(120 * z), CInt(80 * z)), ed.AutoScrollMinSize)
        Using p As Bitmap = Painted(ed)
            Near(Color.Blue, p.GetPixel(200, 150))
            Near(Color.Red, p.GetPixel(25, 35))
            Near(Color.Red, p.GetPixel(42, 52))
            Near(Color.Blue, p.GetPixel(52, 64))
        End Using
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub RefreshCloseDisplayCopyAndMissingFile()
        Dim ed = Loaded(MakeFile("png", Marked(120, 80, Color.Blue)))
        ed.RotateRight()
        Assert.Equal(New Size(80, 120), ed.GetDisplayedImage().Size)
        ed.ImgEdit_Refresh()
        Assert.Equal(New Size(120, 80), ed.GetDisplayedImage().Size)
        Near(Color.Red, ed.GetDisplayedImage().GetPixel(3, 3))

        ed.Close()
        Assert.Null(ed.GetDisplayedImage())
        Application.DoEvents()
        Using p As Bitmap = Painted(ed)
            Assert.NotEqual(Color.Blue.ToArgb(), p.GetPixel(200, 150).ToArgb())
        End Using

        ' The caller keeps its bitmap: changes to it do not show, and the next load does not dispose it.
        Using b As Bitmap = Marked(60, 30, Color.Lime)
            ed.Display(b)
            b.SetPixel(50, 20, Color.Black)
            Assert.NotSame(b, ed.GetDisplayedImage())
            Assert.Equal(New Size(60, 30), ed.GetDisplayedImage().Size)
            Near(Color.Lime, ed.GetDisplayedImage().GetPixel(50, 20))
            ed.FitTo(ImgEdit.ImgEdit.ImageFit.BestFit, True)
            Application.DoEvents()
            Using p As Bitmap = Painted(ed)
                Near(Color.Lime, p.GetPixel(200, 150))
            End Using

            ed.FileName = Path.Combine(Dir, "missing.png")
            ed.View = True
            Assert.Null(ed.GetDisplayedImage())
            Assert.Equal(Color.Black.ToArgb(), b.GetPixel(50, 20).ToArgb())
        End Using
        ed.FindForm().Dispose()
    End Sub

    ' The Fit property chooses how View fits: BestFit min(400/410, 300/210), FitToWidth 400/450,
    ' OriginalSize 1; the scroll area is the image size times that zoom. FitTo gives the same with the
    ' scroll bars of a zoomed-in image showing.
    <Theory>
    <InlineData(ImgEdit.ImgEdit.ImageFit.BestFit, 390, 195)>
    <InlineData(ImgEdit.ImgEdit.ImageFit.FitToWidth, 356, 178)>
    <InlineData(ImgEdit.ImgEdit.ImageFit.OriginalSize, 400, 200)>
    Sub FitChoosesTheZoom(fit As ImgEdit.ImgEdit.ImageFit, w As Integer, h As Integer)
        Dim file As String = MakeFile("png", Marked(400, 200, Color.Blue))
        Dim ed = Behind.Editor()
        ed.Fit = fit
        ed.FileName = file
        ed.View = True
        Assert.Equal(fit, ed.Fit)
        Assert.Equal(New Size(w, h), ed.AutoScrollMinSize)
        ed.MoreZoom()
        ed.MoreZoom()
        Application.DoEvents()
        ed.FitTo(fit, True)
        Assert.Equal(New Size(w, h), ed.AutoScrollMinSize)
        ed.FindForm().Dispose()
    End Sub

    ' Each step is x1.5 or /1.5; a step past 10 or below 0.05 is not taken (1.5^5 = 7.59, 1.5^-7 = 0.0585).
    <Fact>
    Sub ZoomStepsAndLimits()
        Dim ed = Behind.Editor()
        ed.Display(Marked(400, 200, Color.Blue))
        ed.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        ed.MoreZoom()
        Assert.Equal(New Size(600, 300), ed.AutoScrollMinSize)
        ed.LessZoom()
        Assert.Equal(New Size(400, 200), ed.AutoScrollMinSize)
        For i As Integer = 1 To 8
            ed.MoreZoom()
        Next
        Assert.InRange(ed.AutoScrollMinSize.Width, 3037, 3038)
        ed.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        For i As Integer = 1 To 10
            ed.LessZoom()
        Next
        Assert.Equal(New Size(23, 12), ed.AutoScrollMinSize)
        ed.FindForm().Dispose()
    End Sub

    ' Where the red top-left corner of a 120 x 80 image goes, and the new width (height = 9600 / width).
    ' Flip turns the page upside down (180 degrees).
    <Theory>
    <InlineData("RotateRight", 80, 79, 0)>
    <InlineData("RotateLeft", 80, 0, 119)>
    <InlineData("Flip", 120, 119, 79)>
    <InlineData("Mirror", 120, 119, 0)>
    Sub TurnsMoveTheCorner(how As String, w As Integer, x As Integer, y As Integer)
        ' A painted JPEG, 24-bit PNG, palette PNG, 32-bit PNG and 3-page TIFF.
        For Each kind As String In {"jpg", "PNG24:png", "PNG8:png", "png", "tif"}
            Dim ed = Loaded(If(kind = "tif", Tiff(), MakeFile(kind, Marked(120, 80, Color.Blue))))
            ed.Refresh()
            Dim modified As Integer = -1
            AddHandler ed.ImageModified, Sub(p) modified = p
            CallByName(ed, how, CallType.Method)
            Dim b As Bitmap = ed.GetDisplayedImage()
            Assert.Equal(New Size(w, 9600 \ w), b.Size)
            Near(Color.Red, b.GetPixel(x, y))
            Near(Color.Blue, b.GetPixel(0, 0))
            Assert.Equal(0, modified)
            ed.FindForm().Dispose()
        Next
    End Sub

    ' Pages 120 x 80 blue, 60 x 40 green, 90 x 30 yellow; page 2 is turned and stays turned.
    <Fact>
    Sub PagesKeepTheirEdits()
        Dim ed = Loaded(Tiff())
        Dim modified As Integer = -1
        AddHandler ed.ImageModified, Sub(p) modified = p
        ed.PreviousPage()
        Assert.Equal(0, ed.Selected_Page)
        ed.NextPage()
        Assert.Equal(1, ed.Selected_Page)
        Assert.Equal(New Size(60, 40), ed.GetDisplayedImage().Size)
        Near(Color.Lime, ed.GetDisplayedImage().GetPixel(30, 20))
        ed.RotateRight()
        Assert.Equal(1, modified)
        ed.NextPage()
        ed.NextPage()
        Assert.Equal(2, ed.Selected_Page)
        Assert.Equal(New Size(90, 30), ed.GetDisplayedImage().Size)
        Near(Color.Yellow, ed.GetDisplayedImage().GetPixel(45, 15))
        ed.PreviousPage()
        Assert.Equal(New Size(40, 60), ed.GetDisplayedImage().Size)
        Near(Color.Red, ed.GetDisplayedImage().GetPixel(35, 3))
        ed.Page = 0
        Assert.Equal(0, ed.Selected_Page)
        Assert.Equal(New Size(120, 80), ed.GetDisplayedImage().Size)
        ed.Page = 1
        Assert.Equal(New Size(40, 60), ed.GetDisplayedImage().Size)
        ed.FindForm().Dispose()
    End Sub
End Class
