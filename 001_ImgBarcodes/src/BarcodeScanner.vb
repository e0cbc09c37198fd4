' Finds barcodes in a bitmap by reading it as one bit per pixel and scanning each pixel row on its
' own. Each row becomes a list of same-colour runs. From each black run, CalcNWWidth looks for a
' consistent narrow/wide width pair, which it keeps in cNWidth and cWWidth. NWBarType then turns
' the following runs into the letters n, w, v and m. The letters go to the BarcodeDef's Decode
' only when wide enough light runs border them. Decoded strings from all rows gather in cResult,
' which is filtered by MinHeight once the image is done.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text

Friend Class BarcodeScanner



    ''' <summary>
    ''' A clear bit counts as black; x is a pixel offset into cScanRow, byte x \ 8, bit x Mod 8.
    ''' </summary>
    Private ReadOnly Property IsBlack(ByVal x As Integer) As Boolean
        Get
            Return (cScanRow(x \ 8) And cBitMask(x Mod 8)) = 0
        End Get
    End Property

    ''' <summary>
    ''' Fills cBitMask so entry 0 is 128 and entry 7 is 1, matching 1bpp rows where the leftmost
    ''' pixel is the high bit.
    ''' </summary>
    Private Sub CreateBitMask()
        Dim i As Integer, b As Byte

        b = 1
        For i = 0 To 7
            cBitMask(7 - i) = b
            If i < 7 Then
                b = b * 2
            End If
        Next i
    End Sub

    Private cBitMask As Byte() = New Byte(7) {}

    Private cScanRow As Byte()
    Private nBar As Integer
    Private cBarWidth As Integer()
    Private cBarBlack As Boolean()
    Private cOffset As Integer
    Private cLength As Integer
    Private cNWidth As Integer
    Private cWWidth As Integer
    Private cBCDef As BarcodeDef
    Private cResult As BarcodesResultCollection

    Public ReadOnly Property Result() As BarcodesResultCollection
        Get
            Return cResult
        End Get
    End Property

    ''' <summary>
    ''' Sets the row, offset and length that CalcBars reads, so they must be assigned before it
    ''' runs.
    ''' </summary>
    Private Sub Scan(ByVal ScanRow As Byte(), ByVal offset As Integer, ByVal Length As Integer)
        cScanRow = ScanRow
        cLength = Length
        cOffset = offset

        CalcBars(cBCDef.IsBarcodeBitByBit)
        Scan(cBCDef.IsBarcodeBitByBit)
    End Sub

    ''' <summary>
    ''' Run-length encodes the row. Runs alternate colour, and cBarWidth(k) is the pixel count of
    ''' run k.
    ''' </summary>
    Private Sub CalcBars(ByVal ISBitByBit As Boolean)
        Dim i As Integer
        Dim b As Boolean

        nBar = 0
        cBarWidth = New Integer(10) {}
        cBarBlack = New Boolean(10) {}

        ' Seeding run 0 with the first pixel's colour makes that pixel extend run 0 rather than
        ' open a new run.
        cBarBlack(0) = IsBlack(cOffset)

        For i = 0 To cLength - 1


            ' Doubles the arrays before nBar + 1 could fall outside them, for example growing from
            ' 11 to 21 entries at nBar = 10.
            If nBar >= cBarWidth.Length - 1 Then
                ReDim Preserve cBarWidth(nBar * 2), cBarBlack(nBar * 2)
            End If

            b = IsBlack(cOffset + i)

            If cBarBlack(nBar) = b Then
                cBarWidth(nBar) += 1
            Else
                nBar += 1
                cBarBlack(nBar) = b
                cBarWidth(nBar) = 1
            End If


        Next i

        ' Turns the last run's index into the run count.
        nBar += 1
    End Sub

    Private ImageBits As String = ""

    Private Sub Scan(ByVal ISBitByBit As Boolean)
        Dim j As Integer
        Dim nn As Integer

        Dim end_ As Integer
        Dim start_ As Integer
        Dim b As Boolean

        Dim t As Integer

        ' Starts at 1 so that any candidate has a run before it to test as a leading light zone.
        j = 1
        While j < nBar - cBCDef.MinBarCount
            If cBarBlack(j) Then
                If CalcNWWidth(j, cBCDef.MinBarCount) Then
                    Dim sb As New StringBuilder()

                    start_ = j
                    end_ = j

                    ' Takes runs until one fits neither width. j moves past them, so the next
                    ' search resumes after the candidate.
                    While j < nBar
                        t = NWBarType(cBarWidth(j), ISBitByBit)
                        If t = -1 Then
                            Exit While
                        End If

                        If t = 0 Then
                            sb.Append("n")
                        End If
                        If t = 1 Then
                            sb.Append("w")
                        End If
                        If t = 2 Then
                            sb.Append("v")
                        End If
                        If t = 3 Then
                            sb.Append("m")
                        End If

                        end_ += 1
                        j += 1
                    End While

                    ' end_ now indexes the last classified run.
                    end_ -= 1

                    ' Both neighbouring runs must be at least PctMinWhiteSpace times the wide
                    ' width, and a run must exist after end_.
                    b = cBarWidth(start_ - 1) >= cBCDef.PctMinWhiteSpace * cWWidth
                    If b Then
                        b = end_ < nBar - 1
                    End If
                    If b Then
                        b = cBarWidth(end_ + 1) >= cBCDef.PctMinWhiteSpace * cWWidth
                    End If

                    If b Then


                        Dim ss As String = cBCDef.Decode(sb.ToString())
                        If ss <> "" Then
                            cResult.Add(ss)
                        End If
                    End If
                Else
                    j += 1
                End If
            Else
                j += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns 0 to 3 for n, w, v and m, or -1 when Width fits neither the narrow nor the wide
    ''' width.
    ''' </summary>
    Private Function NWBarType(ByVal Width As Integer, ByVal isBitToBit As Boolean) As Integer
        Dim deviation As Double
        Dim moduleWidth As Integer
        Dim modules As Integer


        If isBitToBit = False Then

            deviation = Math.Min(Math.Abs(Width - cNWidth), Math.Abs(Width - cWWidth))
            If deviation > (cWWidth - cNWidth) * cBCDef.PctNWTolerance Then
                Return -1
            Else
                ' A tie between narrow and wide counts as wide.
                If Math.Abs(Width - cNWidth) < Math.Abs(Width - cWWidth) Then
                    Return 0
                Else
                    Return 1
                End If
            End If
        Else

            deviation = Math.Min(Math.Abs(Width - cNWidth), Math.Abs(Width - cWWidth))
            ' Module width is the wide width divided by BarWidths. With wide 9 and BarWidths 3, a
            ' module is 3, so width 6 rounds to 2 modules, giving 1 (w). Math.Round rounds halves
            ' to even, so 2.5 modules becomes 2.
            moduleWidth = CInt(Math.Round(cWWidth / cBCDef.BarWidths))
            modules = 0
            If moduleWidth <> 0 Then
                modules = CInt(Math.Round(Width / moduleWidth))
                If deviation > (cWWidth - cNWidth) * cBCDef.PctNWTolerance Then Return -1
                If modules = 1 Then
                    Return 0
                ElseIf modules = 2 Then
                    Return 1
                ElseIf modules = 3 Then
                    Return 2
                ElseIf modules = 4 Then
                    Return 3
                End If


            End If
            ' A zero module width, or a module count outside 1 to 4, falls back to narrow.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Takes Length runs from Pos. Their smallest and largest widths become cNWidth and cWWidth,
    ''' which NWBarType relies on. Both are zeroed on rejection.
    ''' </summary>
    Private Function CalcNWWidth(ByVal Pos As Integer, ByVal Length As Integer) As Boolean
        Dim narrow As Integer
        Dim wide As Integer
        Dim a As Double
        Dim maxDeviation As Double
        Dim i As Integer

        narrow = cBarWidth(Pos)
        wide = cBarWidth(Pos)
        For i = 0 To Length - 1
            a = cBarWidth(Pos + i)
            If a > wide Then
                wide = CInt(a)
            End If
            If a < narrow Then
                narrow = CInt(a)
            End If

        Next i

        ' Rejects when wide exceeds narrow times MaxFktNW. For example, widths 2 and 7 fail when
        ' MaxFktNW is 3.
        If narrow * cBCDef.MaxFktNW < wide Then
            cWWidth = 0
            cNWidth = 0
            Return False
        End If
        maxDeviation = 0
        For i = 0 To Length - 1
            ' Each run's distance to the nearer of narrow and wide. With widths 2,2,5,2,6 and a
            ' tolerance of 0.3, run 5 is 1 from wide, within 1.2, so the candidate passes.
            a = Math.Min(Math.Abs(cBarWidth(Pos + i) - narrow), Math.Abs(cBarWidth(Pos + i) - wide))
            If a > maxDeviation Then
                maxDeviation = a
            End If
        Next i
        If maxDeviation > (wide - narrow) * cBCDef.PctNWTolerance Then
            cWWidth = 0
            cNWidth = 0
            Return False
        End If
        cWWidth = wide
        cNWidth = narrow
        Return True
    End Function

    Friend Sub New(ByVal bcd As BarcodeDef)
        cBCDef = bcd
        CreateBitMask()
    End Sub

    Friend Sub Scan(ByVal bmp As Bitmap)
        Dim bd As BitmapData
        Dim r As Byte()
        Dim x As Integer
        Dim y As Integer


        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        ' Asks for the pixels already converted to 1bpp, which is the layout IsBlack reads.
        bd = bmp.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed)

        Try


            cResult = New BarcodesResultCollection()

            ' One buffer of Stride bytes is reused for every row. Stride can exceed Width / 8, but
            ' only bmp.Width pixels are scanned.
            r = New Byte(bd.Stride - 1) {}

            For y = 0 To bmp.Height - 1
                For x = 0 To bd.Stride - 1
                    r(x) = Marshal.ReadByte(bd.Scan0, bd.Stride * y + x)
                Next x

                Scan(r, 0, bmp.Width)
            Next y
            ' Runs once, after all rows, since MinHeight applies to results gathered across rows.
            cResult.Remove(cBCDef.MinHeight)

        Finally
            bmp.UnlockBits(bd)
        End Try
    End Sub
End Class
