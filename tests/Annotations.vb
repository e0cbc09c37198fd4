Imports System.Reflection
Imports Ann = ImgEdit.ImgEdit.Annotation_Type

Public Class AnnotationTests
    Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ' An editor showing a 100 x 80 image, red left half and white right half, at zoom 1, painted once so Px and Py are set.
    Private Shared Function Shown() As ImgEdit.ImgEdit
        Dim ed = Behind.Editor()
        Using b As New Bitmap(100, 80), g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Red, 0, 0, 50, 80)
            ed.Display(b)
        End Using
        ed.FitTo(ImgEdit.ImgEdit.ImageFit.OriginalSize, True)
        ed.Refresh()
        Return ed
    End Function

    Private Shared Function Field(ByVal o As Object, ByVal name As String) As Object
        Return o.GetType().GetField(name, NP).GetValue(o)
    End Function

    Private Shared Function Objects(ByVal ed As ImgEdit.ImgEdit) As IList
        Dim c As Object = GetType(ImgEdit.ImgEdit).GetField("m_drawingObjects", NP).GetValue(ed)
        Return CType(Field(c, "m_Objects"), IList)
    End Function

    ' Answers the next modal form from a timer ticking inside its modal loop; dispose it after.
    Private Shared Function Answer(ByVal act As Action(Of Form)) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       t.Stop()
                                       act(f)
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function Pixel(ByVal ed As ImgEdit.ImgEdit, ByVal x As Integer, ByVal y As Integer) As Integer
        ed.Refresh()
        Using bm As New Bitmap(ed.Width, ed.Height)
            ed.DrawToBitmap(bm, New Rectangle(0, 0, ed.Width, ed.Height))
            Return bm.GetPixel(CInt(Field(ed, "Px")) + x, CInt(Field(ed, "Py")) + y).ToArgb()
        End Using
    End Function

    ' A drag up and left over the white half: frames come out normalised (the line keeps its
    ' direction); pixels at the centre (72,42), the corner (55,15) and the top edge (72,15).
    <Theory>
    <InlineData(Ann.Filled_Rectangle, 55, 15, 36, 56, &HFF000000, &HFF000000, &HFF000000)>
    <InlineData(Ann.Hollow_Rectangle, 55, 15, 36, 56, &HFFFFFFFF, &HFF000000, &HFF000000)>
    <InlineData(Ann.Zone, 55, 15, 36, 56, &HFFFFFFAF, &HFFFFFFAF, &HFFFFFFAF)>
    <InlineData(Ann.Elipse, 55, 15, 36, 56, &HFFFFFFFF, &HFFFFFFFF, &HFF000000)>
    <InlineData(Ann.Line, 90, 70, -35, -55, &HFF000000, &HFF000000, &HFFFFFFFF)>
    <InlineData(Ann.Stamp, 55, 15, 0, 0, &HFFFFFFFF, &HFFFFFFFF, &HFFFFFFFF)>
    Sub DragAddsThatAnnotation(ByVal type As Ann, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal centre As Integer, ByVal corner As Integer, ByVal edge As Integer)
        Dim ed = Shown()
        Assert.Equal(Color.White.ToArgb(), Pixel(ed, 72, 42))
        ed.Add_Annotation(type)
        Behind.Drag(ed, MouseButtons.Left, 90, 70, 55, 15)
        Dim o As Object = Assert.Single(Objects(ed))
        Assert.Equal({x, y}, {o.X, o.Y})
        If TypeOf o Is Annotations.TextGraphic Then
            Assert.Equal(Date.Today.ToShortDateString, Field(o, "m_Text"))
        Else
            Assert.Equal({w, h}, {o.Width, o.Height})
        End If
        Assert.Equal({centre, corner, edge}, {Pixel(ed, 72, 42), Pixel(ed, 55, 15), Pixel(ed, 72, 15)})
        ed.FindForm().Dispose()
    End Sub

    <Theory>
    <InlineData("btnOK", 1)>
    <InlineData("btnCancel", 0)>
    Sub NoteAsksThroughFrmAddNote(ByVal button As String, ByVal count As Integer)
        Dim ed = Shown()
        ed.Add_Annotation(Ann.Note)
        Using Answer(Sub(f)
                         f.Controls("txtNote").Text = "hello note"
                         CType(f.Controls(button), Button).PerformClick()
                     End Sub)
            Behind.Drag(ed, MouseButtons.Left, 20, 10, 60, 50)
        End Using
        Assert.Equal(count, Objects(ed).Count)
        If count = 1 Then
            Dim o As Annotations.TextGraphic = Objects(ed)(0)
            Assert.Equal("hello note", Field(o, "m_Text"))
            Assert.Equal({20, 10, 41, 41}, {o.X, o.Y, o.Width, o.Height})
        End If
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub ImageComesThroughTheOpenFileDialog()
        Dim file As String = Path.Combine(Path.GetTempPath(), "ann-blue.png")
        Using b As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.Blue)
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        ' Mono's dialog hangs when the folder it remembers is gone, so it starts afresh.
        IO.File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".mono", "mwf_config"))
        Dim ed = Shown()
        ed.Add_Annotation(Ann.Image)
        ' Mono's dialog: the editable combo box is the file name, then its Open button.
        Using Answer(Sub(f)
                         f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                         f.Controls.OfType(Of Button).First(Function(c) c.Text = "Open").PerformClick()
                     End Sub)
            Behind.Drag(ed, MouseButtons.Left, 60, 20, 90, 60)
        End Using
        Assert.IsType(Of Annotations.ImageGraphic)(Assert.Single(Objects(ed)))
        Assert.Equal(Color.Blue.ToArgb(), Pixel(ed, 75, 40))
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub EditModeSelectsMovesRotatesDeletes()
        Dim ed = Shown()
        ed.Add_Annotation(Ann.Filled_Rectangle)
        Behind.Drag(ed, MouseButtons.Left, 10, 10, 50, 40)
        Dim o As Annotations.GraphicObject = Objects(ed)(0)
        ed.Edit_Annotations()
        Behind.Drag(ed, MouseButtons.Left, 80, 70, 80, 70)
        Assert.Null(Field(ed, "m_SelectedObject"))
        Behind.Drag(ed, MouseButtons.Left, 20, 20, 20, 20)
        Assert.Same(o, Field(ed, "m_SelectedObject"))
        Behind.Drag(ed, MouseButtons.Left, 20, 20, 40, 30)
        Assert.Equal({30, 20}, {o.X, o.Y})
        Assert.Equal(Color.Black.ToArgb(), Pixel(ed, 70, 50))
        ' From 0 degrees (right of its origin) to 90 (below it).
        Behind.Drag(ed, MouseButtons.Right, 60, 20, 30, 50)
        Assert.Equal(90.0F, o.Rotation)
        ' Turned about (30,20), it now covers x -1..30, y 20..61: hit and painted there only.
        Assert.Equal({Color.White.ToArgb(), Color.Black.ToArgb()}, {Pixel(ed, 60, 30), Pixel(ed, 20, 50)})
        Behind.Drag(ed, MouseButtons.Left, 60, 30, 60, 30)
        Assert.Null(Field(ed, "m_SelectedObject"))
        Behind.Drag(ed, MouseButtons.Left, 20, 50, 20, 50)
        Assert.Same(o, Field(ed, "m_SelectedObject"))
        GetType(Control).GetMethod("OnKeyDown", NP).Invoke(ed, {New KeyEventArgs(Keys.Delete)})
        Assert.Empty(Objects(ed))
        Assert.Equal(Color.Red.ToArgb(), Pixel(ed, 20, 50))
        ed.FindForm().Dispose()
    End Sub

    <Fact>
    Sub GlassShowsZoomsAndCloses()
        Dim ed = Shown()
        ed.OpenGlass()
        Assert.Empty(ed.Controls.OfType(Of ImgEdit.frmGlass))
        ed.EnabledGlass = True
        ed.OpenGlass()
        Dim glass As ImgEdit.frmGlass = Assert.Single(ed.Controls.OfType(Of ImgEdit.frmGlass))
        Assert.True(glass.Visible)
        Dim pic As PictureBox = glass.Controls(0)
        ' The glass shows the image from 50 px left of and above the pointer: pointer (90,80) puts
        ' image (40+x,30+y) at glass (x,y) at zoom 1, (55+x/1.5,45+y/1.5) at zoom 1.5 (red is x < 50).
        Behind.Mouse(ed, "Move", MouseButtons.None, CInt(Field(ed, "Px")) + 90, CInt(Field(ed, "Py")) + 80)
        Dim at = Function(x As Integer) CType(pic.Image, Bitmap).GetPixel(x, 10).ToArgb()
        Assert.Equal({Color.Red.ToArgb(), Color.White.ToArgb()}, {at(3), at(20)})
        GetType(Control).GetMethod("OnMouseWheel", NP).Invoke(pic, {New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120)})
        Assert.Equal(1.5, glass.Zoom)
        Assert.Equal(Color.White.ToArgb(), at(3))
        ' Never below 1, and back at 1 the view is the first one again.
        For i As Integer = 1 To 2
            GetType(Control).GetMethod("OnMouseWheel", NP).Invoke(pic, {New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120)})
        Next
        Assert.Equal(1.0, glass.Zoom)
        Assert.Equal(Color.Red.ToArgb(), at(3))
        ed.CloseGlass()
        Assert.False(glass.Visible)
        Assert.False(ed.EnabledGlass)
        ed.FindForm().Dispose()
    End Sub
End Class
