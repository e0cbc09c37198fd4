Public Class ViewingTests
    <Fact>
    Sub LicenceRefusesWithoutKey()
        Assert.ThrowsAny(Of Exception)(Function() New ImgEdit.ImgEdit())
    End Sub

    <Fact>
    Sub LoadsAPng()
        Dim file As String = Path.Combine(Path.GetTempPath(), "view.png")
        Using b As New Bitmap(120, 80)
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        Dim ed = Behind.Editor()
        ed.FileName = file
        ed.View = True
        Application.DoEvents()
        Assert.Equal(120, ed.GetDisplayedImage().Width)
        ed.FindForm().Dispose()
    End Sub
End Class
