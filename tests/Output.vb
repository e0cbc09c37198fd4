Imports PdfSharp.Pdf.IO

Public Class OutputTests
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "OutputTests") & Path.DirectorySeparatorChar

    ' A 3-page TIFF of 500 x 250 pixels at 127 dpi (10 x 5 cm), made with ImageMagick.
    Private Function Tiff() As String
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Dir)
        Dim f As String = Dir & "x.tif"
        Process.Start("convert", "-size 500x250 xc:red xc:lime xc:blue -units PixelsPerInch -density 127 " & f).WaitForExit()
        Return f
    End Function

    Private Shared Function Cm(ByVal pt As Double) As Double
        Return Math.Round(pt / 72 * 2.54, 1)
    End Function

    ' Width and height in centimetres of each page of a PDF.
    Private Shared Function Pages(ByVal pdf As String) As String
        Dim s As String = ""
        Using d = PdfReader.Open(pdf, PdfDocumentOpenMode.Import)
            For Each p As PdfSharp.Pdf.PdfPage In d.Pages
                s &= " " & Cm(p.Width.Point) & "x" & Cm(p.Height.Point)
            Next
        End Using
        Return s.Trim()
    End Function

    ' Page 2 edited: all pages go into one PDF, each page at pixels / dpi. Then with page 1 edited
    ' and page 2 shown, the shown page alone, and one file a page into a folder (a missing one
    ' gets nothing).
    <Fact>
    Sub ExportsToPdf()
        Dim ed = Behind.Editor()
        ed.FileName = Tiff()
        ed.View = True
        ed.NextPage()
        ed.RotateRight()
        ed.Export_To_PDF(Dir & "all.pdf", True)
        ed.PreviousPage()
        ed.RotateRight()
        ed.NextPage()
        ed.Export_To_PDF(Dir & "one.pdf", True, True)
        Directory.CreateDirectory(Dir & "each")
        ed.Export_To_PDF(Dir & "each" & Path.DirectorySeparatorChar, False)
        ed.Export_To_PDF(Dir & "none" & Path.DirectorySeparatorChar, False)
        ed.FindForm().Dispose()
        Assert.Equal("10x5 5x10 10x5", Pages(Dir & "all.pdf"))
        Assert.Equal("10x5", Pages(Dir & "one.pdf"))
        Dim files As String() = Directory.GetFiles(Dir & "each")
        Array.Sort(files)
        Assert.Equal({"000001.pdf", "000002.pdf", "000003.pdf"}, Array.ConvertAll(files, Function(x) Path.GetFileName(x)))
        Assert.Equal("5x10", Pages(files(0)))
        Assert.False(Directory.Exists(Dir & "none"))
    End Sub

    ' Print or PrintSelectedPage of a 3-page image, with the print dialog's OK or Cancel pressed
    ' by a timer as a user would; cups-pdf writes what is printed to $HOME/PDF.
    <Theory>
    <InlineData(False, True, 3)>
    <InlineData(True, True, 1)>
    <InlineData(False, False, 0)>
    Sub Prints(ByVal selected As Boolean, ByVal accept As Boolean, ByVal pages As Integer)
        Dim outDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        ' cups-pdf makes this folder only with its first job.
        Directory.CreateDirectory(outDir)
        Dim before As String() = Directory.GetFiles(outDir)
        Dim ed = Behind.Editor()
        ed.FileName = Tiff()
        ed.View = True
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               Dim dlg As Form = Nothing
                               For Each f As Form In Application.OpenForms
                                   If f.AcceptButton IsNot Nothing Then dlg = f
                               Next
                               If dlg Is Nothing Then Exit Sub
                               t.Stop()
                               If accept Then dlg.AcceptButton.PerformClick() Else dlg.CancelButton.PerformClick()
                           End Sub
        t.Start()
        If selected Then ed.PrintSelectedPage() Else ed.Print()
        t.Dispose()
        ed.FindForm().Dispose()
        ' The job is written after Print returns: wait for a new file that PDFsharp can read.
        Dim found As Integer = 0
        For i As Integer = 1 To If(accept, 60, 10)
            Threading.Thread.Sleep(500)
            For Each f As String In Directory.GetFiles(outDir)
                If Array.IndexOf(before, f) < 0 Then
                    Try
                        Using d = PdfReader.Open(f, PdfDocumentOpenMode.Import)
                            found = d.PageCount
                        End Using
                    Catch ex As Exception
                    End Try
                End If
            Next
            If found > 0 Then Exit For
        Next
        Assert.Equal(pages, found)
    End Sub

    ' OCR of a printed line, whole or with the first word selected by a left drag, or after a
    ' start that failed as ocr.exe was not found; ocr.exe's files in the program folder are gone
    ' once OCR_Completed is raised.
    <Theory>
    <InlineData(False, "HELLO WORLD", False)>
    <InlineData(True, "HELLO", False)>
    <InlineData(False, "HELLO WORLD", True)>
    Sub ReadsText(ByVal selection As Boolean, ByVal expected As String, ByVal failFirst As Boolean)
        Dim ed = Behind.Editor()
        Using b As New Bitmap(380, 70), g As Graphics = Graphics.FromImage(b), f As New Font(FontFamily.GenericSansSerif, 32, GraphicsUnit.Pixel)
            g.Clear(Color.White)
            g.DrawString("HELLO", f, Brushes.Black, 10, 15)
            g.DrawString("WORLD", f, Brushes.Black, 200, 15)
            ' Under libgdiplus a new bitmap has no resolution, and OCR of a selection copies it.
            b.SetResolution(96, 96)
            Directory.CreateDirectory(Dir)
            b.Save(Dir & "ocr.png")
        End Using
        ed.FileName = Dir & "ocr.png"
        ed.View = True
        ed.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        Application.DoEvents()
        If selection Then
            ed.SetSelection = True
            Behind.Drag(ed, MouseButtons.Left, 2, 2, 180, 68)
        End If
        Dim text As String = Nothing
        AddHandler ed.OCR_Completed, Sub(r) text = r
        If failFirst Then
            Dim path As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", "/usr/bin:/bin")
            Try
                Assert.ThrowsAny(Of Exception)(Sub() ed.OCR_Image())
            Finally
                Environment.SetEnvironmentVariable("PATH", path)
            End Try
        End If
        Dim folderBefore As String() = Directory.GetFiles(Application.StartupPath)
        ed.OCR_Image()
        For i As Integer = 1 To 300
            If text IsNot Nothing Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Next
        ed.FindForm().Dispose()
        Assert.Equal(expected, (text & "").Trim())
        Assert.Equal(folderBefore, Directory.GetFiles(Application.StartupPath))
    End Sub
End Class
