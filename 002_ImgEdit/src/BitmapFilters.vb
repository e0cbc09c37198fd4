Namespace BitmapFilters

    ''' <summary>
    ''' The filters behind ImgEdit's Filter_* methods. Each works in place on the 24bpp bitmap it
    ''' is handed and returns True when it changed it, or False, leaving it alone, when its
    ''' arguments are out of range.
    ''' </summary>
    Public Class BitmapFilter

#Region "Pixel Access"
        ' src is a copy of the pixels as they were, dst the pixels that are written back; both
        ' hold B, G, R for each pixel with rows stride bytes apart.
        Private Delegate Sub PixelWork(ByVal src() As Byte, ByVal dst() As Byte, ByVal w As Integer, ByVal h As Integer, ByVal stride As Integer)

        Private Shared Function Apply(ByVal b As Bitmap, ByVal work As PixelWork) As Boolean
            Dim rc As New Rectangle(0, 0, b.Width, b.Height)
            Dim bmData As Imaging.BitmapData = b.LockBits(rc, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
            Dim dst(bmData.Stride * b.Height - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(bmData.Scan0, dst, 0, dst.Length)
            work(CType(dst.Clone, Byte()), dst, b.Width, b.Height, bmData.Stride)
            System.Runtime.InteropServices.Marshal.Copy(dst, 0, bmData.Scan0, dst.Length)
            b.UnlockBits(bmData)
            Return True
        End Function

        ' The index of pixel (x, y); outside the image the nearest edge pixel is taken.
        Private Shared Function Pos(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal stride As Integer) As Integer
            Return Math.Min(Math.Max(y, 0), h - 1) * stride + Math.Min(Math.Max(x, 0), w - 1) * 3
        End Function

        Private Shared Function Clamp(ByVal v As Double) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function
#End Region

#Region "Colour"
        ' Passes each channel through its own table of 256 values.
        Private Shared Function MapChannels(ByVal b As Bitmap, ByVal blue() As Byte, ByVal green() As Byte, ByVal red() As Byte) As Boolean
            Return Apply(b, Sub(src, dst, w, h, stride)
                                For y As Integer = 0 To h - 1
                                    For x As Integer = 0 To w - 1
                                        Dim p As Integer = y * stride + x * 3
                                        dst(p) = blue(src(p))
                                        dst(p + 1) = green(src(p + 1))
                                        dst(p + 2) = red(src(p + 2))
                                    Next
                                Next
                            End Sub)
        End Function

        Private Shared Function Table(ByVal f As Func(Of Integer, Double)) As Byte()
            Dim t(255) As Byte
            For v As Integer = 0 To 255
                t(v) = Clamp(f(v))
            Next
            Return t
        End Function

        Public Shared Function Grayscale(ByVal b As Bitmap) As Boolean
            Return Apply(b, Sub(src, dst, w, h, stride)
                                For y As Integer = 0 To h - 1
                                    For x As Integer = 0 To w - 1
                                        Dim p As Integer = y * stride + x * 3
                                        Dim gray As Byte = Clamp(0.114 * src(p) + 0.587 * src(p + 1) + 0.299 * src(p + 2))
                                        dst(p) = gray
                                        dst(p + 1) = gray
                                        dst(p + 2) = gray
                                    Next
                                Next
                            End Sub)
        End Function

        Public Shared Function Invert(ByVal b As Bitmap) As Boolean
            Dim t() As Byte = Table(Function(v) 255 - v)
            Return MapChannels(b, t, t, t)
        End Function

        ' value -100 to 100 adds up to 255 to every channel, or takes it away.
        Public Shared Function Brightness(ByVal b As Bitmap, ByVal value As Integer) As Boolean
            If value < -100 Or value > 100 Then Return False
            Dim t() As Byte = Table(Function(v) v + value * 255 / 100)
            Return MapChannels(b, t, t, t)
        End Function

        ' value -100 to 100 scales the distance from mid-gray: -100 makes everything gray, 100
        ' doubles it.
        Public Shared Function Contrast(ByVal b As Bitmap, ByVal value As Integer) As Boolean
            If value < -100 Or value > 100 Then Return False
            Dim t() As Byte = Table(Function(v) (v - 127.5) * (100 + value) / 100 + 127.5)
            Return MapChannels(b, t, t, t)
        End Function

        ' Gamma correction per channel: above 1 brightens, below 1 darkens, 1 keeps.
        Public Shared Function Gamma(ByVal b As Bitmap, ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Boolean
            If red <= 0 Or green <= 0 Or blue <= 0 Then Return False
            Dim curve As Func(Of Double, Byte()) = Function(g) Table(Function(v) 255 * (v / 255) ^ (1 / g))
            Return MapChannels(b, curve(blue), curve(green), curve(red))
        End Function

        ' Adds an offset of -255 to 255 to each channel.
        Public Shared Function Color(ByVal b As Bitmap, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As Boolean
            If red < -255 Or red > 255 Or green < -255 Or green > 255 Or blue < -255 Or blue > 255 Then Return False
            Return MapChannels(b, Table(Function(v) v + blue), Table(Function(v) v + green), Table(Function(v) v + red))
        End Function
#End Region

#Region "3x3 Neighbourhood"
        ' Each channel of each pixel becomes f of that channel's 3x3 neighbourhood, given row by
        ' row with the pixel itself at 4.
        Private Shared Function Neighbourhood(ByVal b As Bitmap, ByVal f As Func(Of Integer(), Double)) As Boolean
            Return Apply(b, Sub(src, dst, w, h, stride)
                                Dim n(8) As Integer
                                For y As Integer = 0 To h - 1
                                    For x As Integer = 0 To w - 1
                                        For c As Integer = 0 To 2
                                            For i As Integer = 0 To 8
                                                n(i) = src(Pos(x + (i Mod 3) - 1, y + (i \ 3) - 1, w, h, stride) + c)
                                            Next
                                            dst(y * stride + x * 3 + c) = Clamp(f(n))
                                        Next
                                    Next
                                Next
                            End Sub)
        End Function

        Private Shared Function Weigh(ByVal k() As Integer, ByVal n() As Integer) As Integer
            Dim sum As Integer = 0
            For i As Integer = 0 To 8
                sum += k(i) * n(i)
            Next
            Return sum
        End Function

        Private Shared Function Convolve(ByVal b As Bitmap, ByVal k() As Integer, ByVal factor As Integer, ByVal offset As Integer) As Boolean
            If factor <= 0 Then Return False
            Return Neighbourhood(b, Function(n) Weigh(k, n) / factor + offset)
        End Function

        Public Shared Function Smooth(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer() {1, 1, 1, 1, weight, 1, 1, 1, 1}, weight + 8, 0)
        End Function

        Public Shared Function GaussianBlur(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer() {1, 2, 1, 2, weight, 2, 1, 2, 1}, weight + 12, 0)
        End Function

        Public Shared Function MeanRemoval(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer() {-1, -1, -1, -1, weight, -1, -1, -1, -1}, weight - 8, 0)
        End Function

        Public Shared Function Sharpen(ByVal b As Bitmap, ByVal weight As Integer) As Boolean
            Return Convolve(b, New Integer() {0, -2, 0, -2, weight, -2, 0, -2, 0}, weight - 8, 0)
        End Function

        Public Shared Function EmbossLaplacian(ByVal b As Bitmap) As Boolean
            Return Convolve(b, New Integer() {-1, 0, -1, 0, 4, 0, -1, 0, -1}, 1, 127)
        End Function

        Public Shared Function EdgeDetectQuick(ByVal b As Bitmap) As Boolean
            Return Convolve(b, New Integer() {-1, -1, -1, 0, 0, 0, 1, 1, 1}, 1, 127)
        End Function
#End Region

#Region "Edges"
        ' Edge strengths below the threshold become 0.
        Private Shared Function Cut(ByVal v As Double, ByVal threshold As Byte) As Double
            If v < threshold Then Return 0
            Return v
        End Function

        ' The largest difference across the pixel, between opposite neighbours.
        Private Shared Function Difference(ByVal n() As Integer) As Integer
            Return Math.Max(Math.Max(Math.Abs(n(0) - n(8)), Math.Abs(n(1) - n(7))), Math.Max(Math.Abs(n(2) - n(6)), Math.Abs(n(3) - n(5))))
        End Function

        ' filterType 1 Kirsch (the strongest of the eight compass kernels), 2 Prewitt, 3 Sobel
        ' (gradient magnitude).
        Public Shared Function MathFilter(ByVal b As Bitmap, ByVal filterType As Short, ByVal threshold As Byte) As Boolean
            Dim gx(), gy() As Integer
            Select Case filterType
                Case 1
                    Dim ring() As Integer = {0, 1, 2, 5, 8, 7, 6, 3}
                    Dim k(7)() As Integer
                    For r As Integer = 0 To 7
                        k(r) = New Integer(8) {}
                        For i As Integer = 0 To 7
                            k(r)(ring((i + r) Mod 8)) = If(i < 3, 5, -3)
                        Next
                    Next
                    Return Neighbourhood(b, Function(n) Cut(k.Max(Function(kr) Weigh(kr, n)), threshold))
                Case 2
                    gx = New Integer() {-1, 0, 1, -1, 0, 1, -1, 0, 1}
                    gy = New Integer() {-1, -1, -1, 0, 0, 0, 1, 1, 1}
                Case 3
                    gx = New Integer() {-1, 0, 1, -2, 0, 2, -1, 0, 1}
                    gy = New Integer() {-1, -2, -1, 0, 0, 0, 1, 2, 1}
                Case Else
                    Return False
            End Select
            Return Neighbourhood(b, Function(n) Cut(Math.Sqrt(Weigh(gx, n) ^ 2 + Weigh(gy, n) ^ 2), threshold))
        End Function

        ' Vertical difference: finds horizontal edges.
        Public Shared Function S_EdgesVert(ByVal b As Bitmap) As Boolean
            Return Neighbourhood(b, Function(n) Math.Abs(n(1) - n(7)))
        End Function

        ' Horizontal difference: finds vertical edges.
        Public Shared Function S_EdgesHor(ByVal b As Bitmap) As Boolean
            Return Neighbourhood(b, Function(n) Math.Abs(n(3) - n(5)))
        End Function

        ' The largest difference between the pixel and a neighbour.
        Public Shared Function Homogenity(ByVal b As Bitmap, ByVal threshold As Byte) As Boolean
            Return Neighbourhood(b, Function(n) Cut(n.Max(Function(v) Math.Abs(v - n(4))), threshold))
        End Function

        Public Shared Function S_EdgesDirect(ByVal b As Bitmap, ByVal threshold As Byte) As Boolean
            Return Neighbourhood(b, Function(n) Cut(Difference(n), threshold))
        End Function

        ' Where the difference across a pixel reaches the threshold, the pixel is pushed away from
        ' the mean of its neighbours; elsewhere it stays.
        Public Shared Function EdgeEnhance(ByVal b As Bitmap, ByVal threshold As Byte) As Boolean
            Return Neighbourhood(b, Function(n)
                                        If Difference(n) < threshold Then Return n(4)
                                        Return 2 * n(4) - (n.Sum() - n(4)) / 8
                                    End Function)
        End Function
#End Region

#Region "Displacements"
        ' Each pixel takes the colour at the point of the image that map gives for it: with
        ' antiAlias blended from the four pixels around that point, otherwise the nearest one.
        Private Shared Function Displace(ByVal b As Bitmap, ByVal antiAlias As Boolean, ByVal map As Func(Of Integer, Integer, PointF)) As Boolean
            Return Apply(b, Sub(src, dst, w, h, stride)
                                For y As Integer = 0 To h - 1
                                    For x As Integer = 0 To w - 1
                                        Dim s As PointF = map(x, y)
                                        Dim p As Integer = y * stride + x * 3
                                        If antiAlias Then
                                            Dim x0 As Integer = CInt(Math.Floor(s.X))
                                            Dim y0 As Integer = CInt(Math.Floor(s.Y))
                                            Dim fx As Double = s.X - x0
                                            Dim fy As Double = s.Y - y0
                                            Dim p00 As Integer = Pos(x0, y0, w, h, stride)
                                            Dim p10 As Integer = Pos(x0 + 1, y0, w, h, stride)
                                            Dim p01 As Integer = Pos(x0, y0 + 1, w, h, stride)
                                            Dim p11 As Integer = Pos(x0 + 1, y0 + 1, w, h, stride)
                                            For c As Integer = 0 To 2
                                                dst(p + c) = Clamp((src(p00 + c) * (1 - fx) + src(p10 + c) * fx) * (1 - fy) + (src(p01 + c) * (1 - fx) + src(p11 + c) * fx) * fy)
                                            Next
                                        Else
                                            Dim q As Integer = Pos(CInt(Math.Round(s.X)), CInt(Math.Round(s.Y)), w, h, stride)
                                            For c As Integer = 0 To 2
                                                dst(p + c) = src(q + c)
                                            Next
                                        End If
                                    Next
                                Next
                            End Sub)
        End Function

        ' A displacement about the centre: the pixel at radius r and angle a takes the point at
        ' radius radius(r) and angle a + turn(r).
        Private Shared Function Around(ByVal b As Bitmap, ByVal antiAlias As Boolean, ByVal radius As Func(Of Double, Double), ByVal turn As Func(Of Double, Double)) As Boolean
            Dim cx As Double = (b.Width - 1) / 2
            Dim cy As Double = (b.Height - 1) / 2
            Return Displace(b, antiAlias, Function(x, y)
                                              Dim r As Double = Math.Sqrt((x - cx) ^ 2 + (y - cy) ^ 2)
                                              Dim a As Double = Math.Atan2(y - cy, x - cx) + turn(r)
                                              Return New PointF(CSng(cx + radius(r) * Math.Cos(a)), CSng(cy + radius(r) * Math.Sin(a)))
                                          End Function)
        End Function

        ' Each pixel from a random neighbour up to degree pixels away.
        Public Shared Function RandomJitter(ByVal b As Bitmap, ByVal degree As Integer) As Boolean
            If degree < 0 Then Return False
            Dim rnd As New Random
            Return Displace(b, False, Function(x, y) New PointF(x + rnd.Next(-degree, degree + 1), y + rnd.Next(-degree, degree + 1)))
        End Function

        ' Turns each pixel about the centre by degree radians for each pixel of its distance.
        Public Shared Function Swirl(ByVal b As Bitmap, ByVal degree As Double, ByVal antiAlias As Boolean) As Boolean
            Return Around(b, antiAlias, Function(r) r, Function(r) degree * r)
        End Function

        ' Bulges the circle inside the smaller half-side out, as seen on a sphere.
        Public Shared Function Sphere(ByVal b As Bitmap, ByVal antiAlias As Boolean) As Boolean
            Dim edge As Double = Math.Min(b.Width, b.Height) / 2
            Return Around(b, antiAlias, Function(r) If(r < edge, r * r / edge, r), Function(r) 0)
        End Function

        ' Rings about the centre, wave pixels high and 2 pi wave pixels apart.
        Public Shared Function Ripple(ByVal b As Bitmap, ByVal wave As Double, ByVal antiAlias As Boolean) As Boolean
            If wave <= 0 Then Return False
            Return Around(b, antiAlias, Function(r) r + wave * Math.Sin(r / wave), Function(r) 0)
        End Function

        ' Waves across both axes, wave pixels high and 2 pi wave pixels apart.
        Public Shared Function Water(ByVal b As Bitmap, ByVal wave As Double, ByVal antiAlias As Boolean) As Boolean
            If wave <= 0 Then Return False
            Return Displace(b, antiAlias, Function(x, y) New PointF(CSng(x + wave * Math.Sin(y / wave)), CSng(y + wave * Math.Cos(x / wave))))
        End Function

        ' Fine rings about the centre, degree pixels high, that beat against the pixel grid.
        Public Shared Function Moire(ByVal b As Bitmap, ByVal degree As Double) As Boolean
            Return Around(b, False, Function(r) r + degree * Math.Sin(r), Function(r) 0)
        End Function

        ' Blocks of pixel x pixel take their mean colour; grid draws each block's top and left
        ' line black.
        Public Shared Function Pixelate(ByVal b As Bitmap, ByVal pixel As Short, ByVal grid As Boolean) As Boolean
            If pixel < 1 Then Return False
            Return Apply(b, Sub(src, dst, w, h, stride)
                                For by As Integer = 0 To h - 1 Step pixel
                                    For bx As Integer = 0 To w - 1 Step pixel
                                        Dim ey As Integer = Math.Min(by + pixel, h) - 1
                                        Dim ex As Integer = Math.Min(bx + pixel, w) - 1
                                        Dim sum(2) As Integer
                                        For y As Integer = by To ey
                                            For x As Integer = bx To ex
                                                For c As Integer = 0 To 2
                                                    sum(c) += src(y * stride + x * 3 + c)
                                                Next
                                            Next
                                        Next
                                        Dim count As Integer = (ey - by + 1) * (ex - bx + 1)
                                        For y As Integer = by To ey
                                            For x As Integer = bx To ex
                                                For c As Integer = 0 To 2
                                                    dst(y * stride + x * 3 + c) = CByte(If(grid And (x = bx Or y = by), 0, sum(c) \ count))
                                                Next
                                            Next
                                        Next
                                    Next
                                Next
                            End Sub)
        End Function
#End Region

    End Class

End Namespace
