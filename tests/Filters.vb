''' <summary>
''' Calls each image filter by name on small synthetic bitmaps and judges it by a measure rather
''' than by exact output: mean channel value, variance, changed pixels or fixed edge values. Every
''' call goes through Filter, which hooks ImageModified, invokes the method by reflection, asserts
''' the event came once exactly when the displayed bitmap was replaced, and returns the pixels as an
''' (x, y) grid. Values and Variance reduce such a grid to numbers. The last test checks, on a
''' three-page TIFF from ImageMagick, that a filtered page survives paging away and back.
''' </summary>
Public Class FilterTests
    Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "filtertests")

    ' A w x h image whose pixel (x, y) is colour(x, y).
    Shared Function Make(w As Integer, h As Integer, colour As Func(Of Integer, Integer, Color)) As Bitmap
        Dim b As New Bitmap(w, h)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                b.SetPixel(x, y, colour(x, y))
            Next
        Next
        Return b
    End Function

    ' An editor showing image.
    Shared Function Show(image As Bitmap) As ImgEdit.ImgEdit
        Dim ed = Behind.Editor()
        ed.Display(image)
        Return ed
    End Function

    ' Calls the filter by name (arg for each Integer parameter, flag for a Boolean one), checks that
    ' ImageModified came once, for the page shown, if the image changed hands (never if not), and
    ' returns the displayed pixels.
    Shared Function Filter(ed As ImgEdit.ImgEdit, name As String, Optional arg As Integer = 10, Optional flag As Boolean = False) As Color(,)
        Dim pages As New List(Of Integer)
        AddHandler ed.ImageModified, Sub(p) pages.Add(p)
        Dim before As Bitmap = ed.GetDisplayedImage()
        Dim m = GetType(ImgEdit.ImgEdit).GetMethod(name)
        ' Each Boolean parameter gets flag and every other gets arg, both boxed, so
        ' Filter_Brightness with arg 50 is called as Filter_Brightness(50).
        m.Invoke(ed, m.GetParameters().Select(Function(p) If(p.ParameterType Is GetType(Boolean), CObj(flag), CObj(arg))).ToArray())
        ' If the displayed reference is unchanged, the filter left the image in place and must
        ' raise no event; a new bitmap must raise exactly one.
        Assert.Equal(If(ed.GetDisplayedImage() Is before, 0, 1), pages.Count)
        Assert.All(pages, Sub(p) Assert.Equal(ed.Selected_Page, p))
        Return Pixels(ed.GetDisplayedImage())
    End Function

    Shared Function Pixels(b As Bitmap) As Color(,)
        ' The grid is indexed (x, y), and Assert.Equal on two such grids compares every pixel.
        Dim c(b.Width - 1, b.Height - 1) As Color
        For y As Integer = 0 To b.Height - 1
            For x As Integer = 0 To b.Width - 1
                c(x, y) = b.GetPixel(x, y)
            Next
        Next
        Return c
    End Function

    Shared Function Values(c As Color(,)) As Double()
        ' CDbl on R makes the array literal Double, so G and B widen with it; the result holds R,
        ' G and B for each pixel in turn.
        Return c.Cast(Of Color).SelectMany(Function(p) {CDbl(p.R), p.G, p.B}).ToArray()
    End Function

    Shared Function Variance(c As Color(,)) As Double
        Dim v = Values(c), m = v.Average()
        ' This is the mean squared distance from the mean, taken over every channel of every
        ' pixel.
        Return v.Select(Function(d) (d - m) ^ 2).Average()
    End Function

    Shared Function Gradient() As Bitmap
        ' All three channels top out at 240 for x = y = 15, within FromArgb's 0 to 255.
        Return Make(16, 16, Function(x, y) Color.FromArgb(x * 16, y * 16, (x + y) * 8))
    End Function

    <Fact>
    Sub GrayscaleEqualisesChannelsAndInvertTwiceRestores()
        Dim ed = Show(Gradient())
        Dim start = Pixels(ed.GetDisplayedImage())
        Dim once = Filter(ed, "Filter_Invert")
        ' Pixel (3, 5) has green 80, so the inverted green must be 175.
        Assert.Equal(255 - start(3, 5).G, CInt(once(3, 5).G))
        Assert.Equal(start, Filter(ed, "Filter_Invert"))
        Dim gray = Filter(ed, "Filter_GrayScale")
        Assert.All(gray.Cast(Of Color), Sub(p) Assert.True(p.R = p.G And p.G = p.B))
        ' Pixel (15, 0) is (240, 0, 120) and (0, 15) is (0, 240, 120); their grays differ only if
        ' red and green weigh differently.
        Assert.NotEqual(gray(15, 0), gray(0, 15))
        ed.FindForm().Dispose()
    End Sub

    ' sign: 1 the measure rises, -1 it falls, 0 out of range: nothing changes.
    <Theory>
    <InlineData("Filter_Brightness", 50, False, 1)>
    <InlineData("Filter_Brightness", -50, False, -1)>
    <InlineData("Filter_Brightness", 101, False, 0)>
    <InlineData("Filter_Brightness", -101, False, 0)>
    <InlineData("Filter_Contrast", 50, True, 1)>
    <InlineData("Filter_Contrast", -50, True, -1)>
    <InlineData("Filter_Contrast", 101, True, 0)>
    <InlineData("Filter_Color", -40, False, -1)>
    <InlineData("Filter_Color", 256, False, 0)>
    <InlineData("Filter_Gama", 3, False, 1)>
    Sub ColourMovesValuesTheRightWay(name As String, value As Integer, spread As Boolean, sign As Integer)
        Dim ed = Show(Gradient())
        Dim start = Pixels(ed.GetDisplayedImage())
        ' Contrast is judged by spread (Variance), and the others by the mean of all channel
        ' values.
        Dim measure As Func(Of Color(,), Double) = If(spread, AddressOf Variance, Function(c) Values(c).Average())
        Dim after = Filter(ed, name, value)
        ' When the value is out of range, every pixel must be as it was.
        If sign = 0 Then Assert.Equal(start, after) Else Assert.Equal(sign, Math.Sign(measure(after) - measure(start)))
        ed.FindForm().Dispose()
    End Sub

    <Theory>
    <InlineData("Filter_Smooth", -1)>
    <InlineData("Filter_GaussianBlur", -1)>
    <InlineData("Filter_Sharpen", 1)>
    <InlineData("Filter_MeanRemoval", 1)>
    Sub ConvolutionsBlurOrSharpenACheckerboard(name As String, sign As Integer)
        ' Squares of 4 pixels at 100 and 155 give mean 127.5 and variance 27.5² = 756.25, which
        ' blurring lowers and sharpening raises.
        Dim ed = Show(Make(32, 32, Function(x, y) If((x \ 4 + y \ 4) Mod 2 = 0, Color.FromArgb(100, 100, 100), Color.FromArgb(155, 155, 155))))
        Dim start = Pixels(ed.GetDisplayedImage())
        Assert.Equal(sign, Math.Sign(Variance(Filter(ed, name)) - Variance(start)))
        ed.FindForm().Dispose()
    End Sub

    <Theory>
    <InlineData("Filter_Swirl", False)>
    <InlineData("Filter_Swirl", True)>
    <InlineData("Filter_Sphere", False)>
    <InlineData("Filter_TimeWrap", False)>
    <InlineData("Filter_Water", True)>
    <InlineData("Filter_Moire", False)>
    <InlineData("Filter_Pixelate", False)>
    <InlineData("Filter_RandomJitter", False)>
    Sub DisplacementsMovePixelsAndKeepTheSize(name As String, flag As Boolean)
        Dim ed = Show(Make(40, 30, Function(x, y) Color.FromArgb(x * 6, y * 8, 0)))
        Dim start = Pixels(ed.GetDisplayedImage())
        ' arg stays at its default of 10; only flag varies between cases.
        Dim after = Filter(ed, name, flag:=flag)
        Assert.Equal({40, 30}, {after.GetLength(0), after.GetLength(1)})
        Assert.NotEqual(start, after)
        ed.FindForm().Dispose()
    End Sub

    ' A flat image comes out flat at value (0: no edge); a bright square on it gives another value
    ' at its corner (8, 8) but not far from it.
    <Theory>
    <InlineData("Filter_EdgeKirsh", 0)>
    <InlineData("Filter_EdgePrewitt", 0)>
    <InlineData("Filter_EdgeSobell", 0)>
    <InlineData("Filter_EdgeHorizontal", 0)>
    <InlineData("Filter_EdgeVertical", 0)>
    <InlineData("Filter_EdgeHomogenity", 0)>
    <InlineData("Filter_EdgeDifference", 0)>
    <InlineData("Filter_EdgeEnhance", 60)>
    <InlineData("Filter_EmbossLaplacian", 127)>
    <InlineData("Filter_EdgeDetectQuick", 127)>
    Sub EdgesFoundOnAStepNotOnAFlat(name As String, value As Integer)
        Dim dark As Color = Color.FromArgb(60, 60, 60)
        Dim ed = Show(Make(32, 32, Function(x, y) dark))
        Assert.All(Filter(ed, name).Cast(Of Color), Sub(p) Assert.Equal(Color.FromArgb(value, value, value), p))
        ' A 16 x 16 square of 200 runs from (8, 8) to (23, 23) on the flat 60; (0, 0) lies eight
        ' pixels from it and must keep the flat value.
        ed.Display(Make(32, 32, Function(x, y) If(x >= 8 And x < 24 And y >= 8 And y < 24, Color.FromArgb(200, 200, 200), dark)))
        Dim stepped = Filter(ed, name)
        Assert.Equal(value, CInt(stepped(0, 0).R))
        Assert.NotEqual(value, CInt(stepped(8, 8).R))
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub FilteredPageStaysInThePageCache()
        ' Created here, as no shared constructor makes it.
        Directory.CreateDirectory(Dir)
        Dim names As New List(Of String)
        For Each c As Color In {Color.Red, Color.Lime, Color.Blue}
            names.Add(Path.Combine(Dir, c.Name & ".png"))
            Make(20, 20, Function(x, y) c).Save(names.Last(), Imaging.ImageFormat.Png)
        Next
        Dim tif As String = Path.Combine(Dir, "three.tif")
        Process.Start(New ProcessStartInfo("convert", String.Join(" ", names) & " -density 96 " & tif) With {.UseShellExecute = False}).WaitForExit()
        Dim ed = Behind.Editor()
        ed.FileName = tif
        ed.View = True
        Assert.Equal(3, ed.Number_Pages)
        ed.NextPage()
        ' Page 1, lime (0, 255, 0), becomes magenta (255, 0, 255).
        Filter(ed, "Filter_Invert")
        ed.PreviousPage()
        Assert.Equal(Color.Red.ToArgb(), ed.GetDisplayedImage().GetPixel(5, 5).ToArgb())
        ed.NextPage()
        Assert.Equal(1, ed.Selected_Page)
        ' Back on page 1 the inverted pixels still show, not the lime the file holds.
        Assert.Equal(Color.Magenta.ToArgb(), ed.GetDisplayedImage().GetPixel(5, 5).ToArgb())
        ed.FindForm().Dispose()
    End Sub
End Class
