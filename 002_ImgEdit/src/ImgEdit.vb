Imports Manager
Imports Manager.clsImgManager
Imports Annotations
Imports System.ComponentModel
Imports System.IO
Imports Imaging = System.Drawing.Imaging
Imports System.Drawing.Imaging

''' <summary>
''' LicenseManager resolves licences for this control through ImgEditLicense.
''' </summary>
<System.ComponentModel.LicenseProviderAttribute(GetType(ImgEdit.ImgEditLicense))> _
Public Class ImgEdit


#Region "Usercontrol - Creation and Destruction"
    ''' <summary>
    ''' This is the demo flag, and IsKeyValid is the only code shown that sets it. Because it is
    ''' Shared, it stays set for all instances once any licence check sets it.
    ''' </summary>
    Friend Shared v_init As Boolean = False

    Private WithEvents Manager As clsImgManager


#End Region

#Region "User Control - Members"

    'Members

    Private GlassBitmap As Bitmap

    Private tmpImgWidth As Integer
    Private tmpImgHeight As Integer
    Private WithEvents frame As frmGlass
    Private GlassOffset As Integer

    'Mouse Position
    Private MouseX As Integer
    Private MouseY As Integer

    'Size Properties
    Private Pwidth As Integer
    Private Pheight As Integer
    Private Px As Integer
    Private Py As Integer

    Private rc As Rectangle

    'Members passed by user
    Private ImageFileName As String


    'Members for controling
    Private Zoom As Single
    Private CurrentFormat As FIManager.FIF
    Private IsMultipage As Boolean
    Private N_Pages As Integer
    Private SelectedPage As Integer
    Private ImgFit As Integer
    Private IsDisplay As Boolean
    Private IsCropping As Boolean
    Private HasSelection As Boolean
    Private Selection_Rectangle As Rectangle
    Private IsGlassEnabled As Boolean
    Private ScrollX, ScrollY As Integer
    Private startX As Integer
    Private StartY As Integer
    Private IsSelection As Boolean
    Private Dragging As Boolean
    Private start As Point, ends As Point, startW As Point, endW As Point

    Private Filters As BitmapFilters.BitmapFilter
    Private WorkingFile As String
    Private appPath As String
    Private IsOCRWorking As Boolean
#End Region

#Region "User Control - Events"
    Friend Delegate Sub SelectionEventHandler(ByVal sender As Object, ByVal e As SelectionEventArgs)
    Friend Event MouseImagePosition As SelectionEventHandler
    Friend Event SelectionChanged As SelectionEventHandler
    Public Event SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer)
    Public Event ImageModified(ByVal Page As Integer)
    Public Event OCR_Completed(ByVal Results As String)

    Private Sub Manager_SaveMultipageProgress(ByVal Pages As Integer, ByVal Value As Integer) Handles Manager.SaveMultipageProgress
        RaiseEvent SaveMultipageProgress(Pages, Value)
    End Sub
    ''' <summary>
    ''' Delete removes the selected annotation, if there is one.
    ''' </summary>
    Private Sub ImgEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyData
            Case Keys.Delete
                If Not SelectedObject Is Nothing Then _
                DeleteSelectedObject()
        End Select
    End Sub
    Private Sub ctrlImgEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.SetStyle(ControlStyles.ResizeRedraw Or _
           ControlStyles.UserPaint Or _
           ControlStyles.AllPaintingInWmPaint Or _
           ControlStyles.DoubleBuffer, True)
        Me.AutoScroll = True
        ' Temporary OCR files and ocr.exe are expected in this folder.
        appPath = Application.StartupPath & IO.Path.DirectorySeparatorChar
        If DisplayedBitmap Is Nothing Then
        Else
            UpdateSize()

        End If
    End Sub

    ''' <summary>
    ''' Draws the image centered when it is smaller than the client area; otherwise it is placed at
    ''' the scroll offset. For example, with an 800-pixel client width, a 1000-pixel image at zoom
    ''' 0.5 gives Pwidth 500 and Px 150. At zoom 1.2 it gives Pwidth 1200 and Px =
    ''' AutoScrollPosition.X, which is 0 or negative. Px, Py, Pwidth and Pheight are kept in fields,
    ''' and the mouse handlers, gscTogoc and the glass all rely on the values from the last paint.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not (DisplayedBitmap Is Nothing) Then
            Dim g As Graphics = e.Graphics
            rc = Me.ClientRectangle

            Dim p As New System.Drawing.Pen(Color.FromArgb(0, 0, 0))
            Pwidth = CInt(DisplayedBitmap.Width * Zoom)
            Pheight = CInt(DisplayedBitmap.Height * Zoom)

            'Calculate X position of Image.
            Px = CInt(IIf(rc.Width < Pwidth, Me.AutoScrollPosition.X, (rc.Width - Pwidth) / 2))
            'Calculate Y position of Image.
            Py = CInt(IIf(rc.Height < Pheight, Me.AutoScrollPosition.Y, (rc.Height - Pheight) / 2))

            ' The border sits one pixel outside the image on each side.
            g.DrawRectangle(p, Px - 1, Py - 1, Pwidth + 1, Pheight + 1)

            ' Bicubic resampling is skipped while an annotation is being dragged, so the frequent
            ' drag repaints use the faster default mode.
            If Not DraggingAnnotations Then g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

            g.DrawImage(DisplayedBitmap, Px, Py, Pwidth, Pheight)
            ' Screen DPI recorded here is what ConvertToPixels uses for margin rectangles.
            m_HorizRes = g.DpiX
            m_VertRes = g.DpiY
            ' After this translation, annotations draw in coordinates relative to the image's
            ' top-left corner. The border and the image above must be drawn before it, because
            ' they use control coordinates.
            If selectionDragging Then DrawSelectionRectangle(g, selectionRect)
            g.TranslateTransform(Px, Py)
            With drawingObjects
                .HorizontalResolution = g.DpiX
                .VerticalResolution = g.DpiY
                .DrawObjects(g, Zoom)
                .DrawSelectedObject(g, SelectedObject, Zoom)
            End With

            ' The demo watermark is drawn last so it stays on top of the image and the
            ' annotations.
            If v_init Then
                Dim sBrush As SolidBrush
                Dim VerticalFormat As StringFormat
                sBrush = New SolidBrush(Color.Black)
                VerticalFormat = New StringFormat
                VerticalFormat.FormatFlags = StringFormatFlags.DirectionVertical
                g.DrawString("ImgEdit - Demo" + vbCrLf + "www.cyrania.com", New Font("Arial", 24, FontStyle.Bold), sBrush, 10, 10, VerticalFormat)
            End If

            p.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Order of precedence: an open glass ignores the mouse, and annotation edit mode handles the
    ''' press and returns. Otherwise the right button cancels the selection and the left button
    ''' starts a rubber-band frame.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If IsGlassEnabled = True Then Exit Sub
        If (DisplayedBitmap Is Nothing) Then Exit Sub
        If IsEditAnnotationEnabled Then
            ' Convert screen to GO coordinates for testing.
            Dim pt As System.Drawing.Point = gscTogoc(e.X, e.Y)
            SelectedObject = drawingObjects.FindObjectAtPoint(pt)
            Me.Invalidate()
            If Not SelectedObject Is Nothing Then
                If (e.Button And Windows.Forms.MouseButtons.Right) <> 0 Then
                    ' Right mouse button is pressed down. Rotate the 
                    ' selected object.
                    rotating = True

                    ' Records the angle from the object to the pointer and the object's current
                    ' rotation. MouseMove rotates by how far that angle changes.
                    startingRotation = AngleToPoint(SelectedObject.GetPosition(), pt)
                    originalRotation = SelectedObject.Rotation

                Else
                    ' Left mouse button is pressed down. Drag the 
                    ' selected object.
                    DraggingAnnotations = True
                    ' The offset from the grab point to the object's origin keeps the object from
                    ' jumping to the pointer when dragging begins.
                    dragOffset.X = SelectedObject.X - pt.X
                    dragOffset.Y = SelectedObject.Y - pt.Y
                End If
            Else
                If (e.Button And Windows.Forms.MouseButtons.Left) <> 0 Then
                    ' Start a selection rectangle.
                    selectionDragging = True
                    ' selectionRect is in control coordinates, and its width and height go
                    ' negative when the pointer moves up or left.
                    selectionRect.X = e.X
                    selectionRect.Y = e.Y
                    selectionRect.Height = 0
                    selectionRect.Width = 0
                End If
            End If

            Exit Sub
        End If
        ' A right click without a drag leaves selection mode. With no selection it also refits to
        ' best fit; with a selection it only repaints, which clears the frame.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not (Dragging) Then
                IsSelection = False
                Me.Cursor = Cursors.Default
                If Not (HasSelection) Then
                    FitTo(ImageFit.BestFit, True)
                Else
                    Me.Invalidate()
                End If
                HasSelection = False
                IsCropping = False
            End If
        Else
            ' While a selection exists, a left press does not start another until a right click
            ' clears it.
            If HasSelection Then Exit Sub
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If (IsSelection) Then

                    Me.Cursor = Cursors.Cross
                    Dragging = True
                    Me.Capture = True
                    ' start and ends are image pixels used for cropping; startW and endW are
                    ' screen points used for the frame.
                    GetImageAndScreenPoints(New Point(e.X, e.Y), start, startW)
                    ends = start
                    endW = startW
                    ' DrawReversibleFrame inverts screen pixels, so drawing the same frame a
                    ' second time erases it. That is why the first frame is drawn at the press.
                    Dim g As Graphics = Me.CreateGraphics
                    DrawSelectionFrame(g)
                    g.Dispose()
                    Exit Sub
                End If


                If Not AnnotationType = Annotation_Type.None Then
                    Me.Cursor = Cursors.IBeam
                    Dragging = True
                    Me.Capture = True
                    GetImageAndScreenPoints(New Point(e.X, e.Y), start, startW)
                    ends = start
                    endW = startW
                    Dim g As Graphics = Me.CreateGraphics
                    DrawSelectionFrame(g)
                    g.Dispose()
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The pointer position is stored before any early exit because the glass reads it.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        MouseX = e.X
        MouseY = e.Y
        If IsGlassEnabled = True Then
            RepaintCroppedPicture()
            Exit Sub
        End If

        If DisplayedBitmap Is Nothing Then Exit Sub

        If IsEditAnnotationEnabled Then
            ' Convert screen to GO coordinates for testing.
            Dim pt As System.Drawing.Point = gscTogoc(e.X, e.Y)
            If Not SelectedObject Is Nothing Then
                If DraggingAnnotations Then
                    pt.Offset(dragOffset.X, dragOffset.Y)
                    ' Keeps the object from being moved to a negative image coordinate.
                    If pt.X < 0 Or pt.Y < 0 Then Exit Sub

                    ' Stops moving once the pointer passes the right or bottom edge of the drawn
                    ' image.
                    If e.X > (Pwidth + Px) Then Exit Sub
                    If e.Y > (Pheight + Py) Then Exit Sub
                    SelectedObject.SetPosition(pt)
                    RaiseEvent Annotations_StatusUpdate(Me, _
                    New StatusUpdateEventArgs(StatusUpdateType.ObjectMoved, _
                    SelectedObject, String.Format("Object Moved to {0}, {1}", _
                    pt.X, pt.Y), pt, 0.0F))
                    Me.Invalidate()
                ElseIf rotating Then
                    Dim angle As Single

                    angle = AngleToPoint(SelectedObject.GetPosition(), pt)
                    ' New rotation = original + (current angle - starting angle), rounded to whole
                    ' degrees. For example, original 30, start 10 and current 55 give 75. VB Mod
                    ' keeps the sign of the left operand, so the result stays between -360 and
                    ' 360.
                    angle = CInt((angle - startingRotation + originalRotation) Mod 360)
                    SelectedObject.Rotation = angle
                    RaiseEvent Annotations_StatusUpdate(Me, _
                    New StatusUpdateEventArgs(StatusUpdateType.ObjectRotated, _
                    SelectedObject, String.Format("Object Rotated to {0} degrees", _
                    angle), Nothing, angle))
                    Me.Invalidate()
                End If
            Else
                If selectionDragging Then
                    selectionRect.Width = e.X - selectionRect.X
                    selectionRect.Height = e.Y - selectionRect.Y
                    Me.Invalidate()
                End If
            End If


            Exit Sub
        End If

        If Dragging Then
            ' The old frame is drawn again to erase it, the end point is updated, and then the new
            ' frame is drawn. Changing this order leaves stale frames on screen.
            Dim g As Graphics = Me.CreateGraphics
            DrawSelectionFrame(g)
            GetImageAndScreenPoints(New Point(e.X, e.Y), ends, endW)
            DrawSelectionFrame(g)
            g.Dispose()
            Dim p1, p2 As Point
            p1 = start
            p2 = ends
            NormalizePoints(p1, p2)
            ' The size counts both end pixels. Start (10,20) and end (12,25) give a size of 3 x 6.
            RaiseEvent SelectionChanged(Me, New SelectionEventArgs(p1, New Size(p2.X - p1.X + 1, p2.Y - p1.Y + 1)))
        Else
            Dim rc As Rectangle
            rc = Me.ClientRectangle

            Dim w, h, posX, posY As Integer

            w = CInt(DisplayedBitmap.Width * Zoom)

            h = CInt(DisplayedBitmap.Height * Zoom)

            'Calculate X position of Image.
            posX = CInt(IIf(rc.Width < w, Me.AutoScrollPosition.X, (rc.Width - w) / 2))
            'Calculate Y position of Image.
            posY = CInt(IIf(rc.Height < h, Me.AutoScrollPosition.Y, (rc.Height - h) / 2))
            ' Reports the pointer in image pixels, using the same placement as OnPaint, or (-1,-1)
            ' when the pointer is outside the image.
            If (e.X >= posX AndAlso e.Y >= posY) AndAlso (e.X < posX + w AndAlso e.Y < posY + h) Then
                RaiseEvent MouseImagePosition(Me, New SelectionEventArgs(New System.Drawing.Point(CInt((e.X - posX) / Zoom), CInt((e.Y - posY) / Zoom))))
            Else
                RaiseEvent MouseImagePosition(Me, New SelectionEventArgs(New System.Drawing.Point(-1, -1)))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Ends what MouseDown started. In edit mode that is a move, a rotation or the rubber band.
    ''' Otherwise the frame is erased and the drag becomes the selection in image pixels, or, with
    ''' an annotation type chosen, that annotation.
    ''' </summary>
    Private Sub ctrlImgEdit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If IsEditAnnotationEnabled Then
            DraggingAnnotations = False
            rotating = False
            selectionDragging = False
            Me.Invalidate()
            Exit Sub
        End If
        If Not (Dragging) Then Exit Sub

        Dim g As Graphics = Me.CreateGraphics
        DrawSelectionFrame(g)
        g.Dispose()
        Dragging = False
        Me.Capture = False
        Dim LineStart As Point = start, LineEnd As Point = ends
        NormalizePoints(start, ends)
        Selection_Rectangle = New Rectangle(start.X, start.Y, ends.X - start.X + 1, ends.Y - start.Y + 1)

        Dim p As GraphicObject = Nothing
        With Selection_Rectangle
            Select Case AnnotationType
                Case Annotation_Type.None
                    HasSelection = True
                Case Annotation_Type.Note
                    AddNote()
                Case Annotation_Type.Stamp
                    p = New TextGraphic(.X, .Y, Date.Today.ToShortDateString, Me.Font, Color.Red)
                Case Annotation_Type.Filled_Rectangle
                    p = New ShapeGraphic(.X, .Y, .Width, .Height, ShapeGraphic.ShapeType.Rectangle, Color.Black, True)
                Case Annotation_Type.Hollow_Rectangle
                    p = New ShapeGraphic(.X, .Y, .Width, .Height, ShapeGraphic.ShapeType.Rectangle, Color.Black, False)
                Case Annotation_Type.Zone
                    p = New ShapeGraphic(.X, .Y, .Width, .Height, ShapeGraphic.ShapeType.Rectangle, Color.FromArgb(80, Color.Yellow), True)
                Case Annotation_Type.Elipse
                    p = New ShapeGraphic(.X, .Y, .Width, .Height, ShapeGraphic.ShapeType.Ellipse, Color.Black, False)
                Case Annotation_Type.Line
                    p = New ShapeGraphic(LineStart.X, LineStart.Y, LineEnd.X - LineStart.X, LineEnd.Y - LineStart.Y, ShapeGraphic.ShapeType.Line, Color.Black, False)
                Case Annotation_Type.Image
                    Dim dlg As New OpenFileDialog
                    If dlg.ShowDialog = DialogResult.OK Then p = New ImageGraphic(.X, .Y, .Width, .Height, New Bitmap(dlg.FileName))
            End Select
        End With
        If Not p Is Nothing Then drawingObjects.Add(p)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The pointer in image pixels, from Px, Py and Zoom of the last paint and kept inside the
    ''' image, and the same point in screen coordinates for DrawReversibleFrame.
    ''' </summary>
    Private Sub GetImageAndScreenPoints(ByVal pt As Point, ByRef imagePoint As Point, ByRef screenPoint As Point)
        imagePoint.X = Math.Max(0, Math.Min(DisplayedBitmap.Width - 1, CInt(Math.Floor((pt.X - Px) / Zoom))))
        imagePoint.Y = Math.Max(0, Math.Min(DisplayedBitmap.Height - 1, CInt(Math.Floor((pt.Y - Py) / Zoom))))
        screenPoint = Me.PointToScreen(New Point(Px + CInt(imagePoint.X * Zoom), Py + CInt(imagePoint.Y * Zoom)))
    End Sub

#End Region

#Region "frame events"


    Private Sub frame_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles frame.Move
        RepaintCroppedPicture()
    End Sub

    ''' <summary>
    ''' The glass zoom times 10 becomes a pixel offset on the sampled area, with 1.0 treated as no
    ''' offset. Zoom 1.5 gives 15 and zoom 2.0 gives 20.
    ''' </summary>
    Private Sub frame_ZoomChanged(ByVal zoom As Double) Handles frame.ZoomChanged
        GlassOffset = zoom * 10
        If GlassOffset = 10 Then GlassOffset = 0
        RepaintCroppedPicture()
    End Sub
#End Region


#Region "Properties"
    ''' <summary>
    ''' Set or Get the image path
    ''' </summary>
    ''' <value>String with Image Filename</value>
    ''' <returns>The name of the Image</returns>
    ''' <remarks>Update this property first with the image path.</remarks>
    <System.ComponentModel.Description("Set the image path")> _
    <System.ComponentModel.Category("ImgEdit")> _
    Public Property FileName() As String
        Get
            Return ImageFileName
        End Get
        Set(ByVal Value As String)
            ' Assigning a name does not load the file; View or Display does.
            ImageFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the user image selection
    ''' </summary>
    ''' <returns>True if the user selection is possible</returns>
    <System.ComponentModel.Category("ImgEdit")> _
    <System.ComponentModel.Description("Enable image selection")> _
    Public Property SetSelection() As Boolean
        Get
            Return IsSelection
        End Get
        Set(ByVal Value As Boolean)
            IsSelection = Value
            If Value Then
                Me.Cursor = Cursors.Cross
            Else
                Me.Cursor = Cursors.Default
            End If
        End Set
    End Property


    ''' <summary>
    ''' Set or Get the image page
    ''' </summary>
    ''' <value>The image page</value>
    ''' <returns>The image page</returns>
    <System.ComponentModel.Description("Set the image page")> _
    <System.ComponentModel.Category("ImgEdit")> _
    Public Property Page() As Integer
        Get
            Return SelectedPage
        End Get
        Set(ByVal Value As Integer)
            ' The value is not range checked before it is stored.
            SelectedPage = Value
            DisplaySelectedPage(Value)
        End Set
    End Property

    Public Enum ImageFit
        BestFit
        FitToWidth
        OriginalSize
    End Enum
    ''' <summary>
    ''' Set or Get the displayed image size
    ''' </summary>
    ''' <value>Best fit, Fit Width or Original Size</value>
    ''' <returns>Best fit, Fit Width or Original Size</returns>
    <System.ComponentModel.Category("ImgEdit")> _
    <System.ComponentModel.Description("Set the image size")> _
    Public Property Fit() As ImageFit
        Get
            Return ImgFit
        End Get
        Set(ByVal Value As ImageFit)
            ' Only stores the mode and repaints. Zoom is recalculated at the next FitTo call.
            ImgFit = Value
            If Not (DisplayedBitmap Is Nothing) Then
                UpdateNewImage()

            End If
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the display command
    ''' </summary>
    <System.ComponentModel.Category("ImgEdit")> _
    <System.ComponentModel.Description("Display the image")> _
    Public Property View() As Boolean
        Get
            Return IsDisplay
        End Get
        Set(ByVal Value As Boolean)
            ' True loads FileName and fits it. False drops the displayed image, while
            ' OriginalBitmap stays loaded.
            IsDisplay = Value
            If Value Then
                Display()
                FitTo(ImgFit, True)
            Else
                DisplayedBitmap = Nothing
                UpdateNewImage()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Read only Property to get the image page number
    ''' </summary>
    ''' <value>The number of pages</value>
    ''' <returns>The number of pages</returns>
    <System.ComponentModel.Description("Image page number")> _
    <System.ComponentModel.Category("ImgEdit")> _
     ReadOnly Property Number_Pages() As Integer
            Get
                Return N_Pages
            End Get
     End Property


    ''' <summary>
    ''' Read only Property to get the selected page
    ''' </summary>
    ''' <value>The selected Page</value>
    ''' <returns>The selected page</returns>
    <System.ComponentModel.Description("Selected image page")> _
    <System.ComponentModel.Category("ImgEdit")> _
     ReadOnly Property Selected_Page() As Integer
            Get
                Return SelectedPage
            End Get
     End Property


    ''' <summary>
    ''' Set the user selection for cropping
    ''' </summary>
    <System.ComponentModel.Category("ImgEdit")> _
    <System.ComponentModel.Description("Crop image selection")> _
    Public WriteOnly Property SetCropSelection() As Boolean
        Set(ByVal Value As Boolean)
            ' CropImage acts only when this is True and a selection exists.
            IsCropping = Value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get the Glass
    ''' </summary>
    ''' <remarks>Ensure that an image was previously displayed.</remarks>
    <System.ComponentModel.Category("ImgEdit")> _
    <System.ComponentModel.Description("Enable or disable the glass")> _
    Public Property EnabledGlass() As Boolean
        Get
            Return IsGlassEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Only sets the flag; OpenGlass shows the glass.
            IsGlassEnabled = Value


        End Set
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' The scroll area is set to the zoomed image size, so scroll bars appear only when the image
    ''' is larger than the client area.
    ''' </summary>
    Private Sub UpdateZoom()
        If Not (DisplayedBitmap Is Nothing) Then
            Me.AutoScrollMinSize = New Size(DisplayedBitmap.Width * Zoom, DisplayedBitmap.Height * Zoom)
            Me.Invalidate()
        End If
    End Sub
    Private Sub UpdateSize()
        If Not (DisplayedBitmap Is Nothing) Then
            ' Sizes the control to the image's unscaled pixel size.
            Me.Width = DisplayedBitmap.Width
            Me.Height = DisplayedBitmap.Height
            Me.AutoScrollMinSize = New Size(DisplayedBitmap.Width * Zoom, DisplayedBitmap.Height * Zoom)
        End If
    End Sub
    Private Sub UpdateNewImage()
        Me.Invalidate()

    End Sub
    ''' <summary>
    ''' Resets the selection, glass, page count and annotations, then loads ImageFileName. A missing
    ''' file or unknown format returns with nothing displayed.
    ''' </summary>
    Public Sub Display()

        If Not (OriginalBitmap Is Nothing) Then
            OriginalBitmap.Dispose()

            DestroyHandles(OriginalBitmap)
            OriginalBitmap = Nothing
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If

        If Not (DisplayedBitmap Is Nothing) Then
            DisplayedBitmap.Dispose()
            DestroyHandles(DisplayedBitmap)
            DisplayedBitmap = Nothing
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If
        HasSelection = False
        IsCropping = False
        CloseGlass()
        N_Pages = 0
        SelectedObject = Nothing
        DeleteAllObjects()

        If Not (IO.File.Exists(ImageFileName)) Then Exit Sub

        Dim FI As New FIManager
        CurrentFormat = FI.Get_FreeImage_Format(ImageFileName)
        If CurrentFormat = FIManager.FIF.FIF_UNKNOWN Then Exit Sub


        ' These formats are decoded by System.Drawing from an in-memory copy of the file bytes, so
        ' the file is not left open by GDI+. Other formats are decoded through FreeImage.
        If CurrentFormat = FIManager.FIF.FIF_BMP Or CurrentFormat = FIManager.FIF.FIF_JPEG Or CurrentFormat = FIManager.FIF.FIF_TIFF Or CurrentFormat = FIManager.FIF.FIF_GIF Or CurrentFormat = FIManager.FIF.FIF_PNG Then
            Dim Bmp As Bitmap
            Dim fInfo As New IO.FileInfo(ImageFileName)
            If Not fInfo.Exists Then Exit Sub
            Dim fStream As New IO.FileStream(ImageFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim Bytes As Integer = Convert.ToInt32(fStream.Length)
            Dim br As IO.FileStream = fStream
            Dim bits(Bytes) As Byte
            br.Read(bits, 0, Bytes)
            br = Nothing
            fStream.Close()
            fStream.Dispose()
            fStream = Nothing
            Dim mStream As New IO.MemoryStream(bits)
            Bmp = New Bitmap(mStream)
            OriginalBitmap = Bmp.Clone
            Bmp.Dispose()
            Bmp = Nothing
            mStream.Flush()

        Else
            OriginalBitmap = FI.Bitmap_From_File(ImageFileName)
        End If
        ' As on a 96 dpi Windows screen: libgdiplus reports 0 dpi for a file that names none, which
        ' the edits' SetResolution copies refuse.
        If OriginalBitmap.HorizontalResolution = 0 Then OriginalBitmap.SetResolution(96, 96)

        IsMultipage = Manager.IsMultipage(OriginalBitmap)
        SelectedPage = 0

        If IsMultipage Then
            ' For single-page images N_Pages stays 0, and CreateDataset then allocates one cache
            ' slot.
            N_Pages = Manager.GetPagesCount(OriginalBitmap)
            DisplayedBitmap = Manager.GetSpecificPage(OriginalBitmap, SelectedPage)
        Else
            DisplayedBitmap = CType(OriginalBitmap.Clone, Bitmap)

        End If
        ' CreateDataset must run after N_Pages is final because it sizes the per-page cache.
        CreateDataset()
        GC.WaitForPendingFinalizers()
        GC.Collect()

    End Sub
    ''' <summary>
    ''' Displays a copy of the caller's bitmap; the caller keeps ownership of Image. Unlike the file
    ''' overload, existing annotations are not cleared. A Nothing image leaves the control empty.
    ''' </summary>
    Public Sub Display(ByVal Image As Bitmap)
        If Not (OriginalBitmap Is Nothing) Then
            OriginalBitmap.Dispose()
            DestroyHandles(OriginalBitmap)
            OriginalBitmap = Nothing


            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If

        If Not (DisplayedBitmap Is Nothing) Then
            DisplayedBitmap.Dispose()
            DestroyHandles(DisplayedBitmap)
            DisplayedBitmap = Nothing

            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If
        HasSelection = False
        IsCropping = False

        CloseGlass()
        N_Pages = 0

        If Not Image Is Nothing Then
            OriginalBitmap = New Bitmap(Image)
            ' As on a 96 dpi Windows screen: libgdiplus leaves the copy at 0 dpi, which the filters' and
            ' edits' SetResolution copies refuse.
            OriginalBitmap.SetResolution(96, 96)
            IsMultipage = Manager.IsMultipage(OriginalBitmap)
            SelectedPage = 0

            If IsMultipage Then
                N_Pages = Manager.GetPagesCount(OriginalBitmap)
                DisplayedBitmap = Manager.GetSpecificPage(OriginalBitmap, SelectedPage)
            Else
                DisplayedBitmap = CType(OriginalBitmap.Clone, Bitmap)

            End If
            CreateDataset()
        End If
    End Sub
    ''' <summary>
    ''' Reloads from ImageFileName, which discards all unsaved page edits.
    ''' </summary>
    Public Sub ImgEdit_Refresh()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        Display()
        FitTo(ImgFit, True)
    End Sub
    ''' <summary>
    ''' Each step multiplies zoom by 1.5, so 1 becomes 1.5 and then 2.25. A step that would pass 10
    ''' is ignored and zoom stays where it is.
    ''' </summary>
    Public Sub MoreZoom()
        HasSelection = False
        IsCropping = False

        CloseGlass()

        Dim NewZoom As Single = Zoom * 1.5F
        If NewZoom <= 10 Then
            Zoom = NewZoom
            UpdateZoom()
        End If


    End Sub

    Public Sub LessZoom()
        HasSelection = False
        IsCropping = False

        CloseGlass()

        Dim NewZoom As Single = Zoom / 1.5F
        ' The lower limit is 0.05; a step that would go below it leaves zoom unchanged.
        If NewZoom >= 0.05 Then
            Zoom = NewZoom

            UpdateZoom()
        End If


    End Sub


    ''' <summary>
    ''' The fit is sized on the control's whole area, as if the scroll bars were gone (under Mono
    ''' ClientRectangle does not exclude them). Best fit keeps a 10-pixel allowance: an 800 x 600
    ''' client and a 1590 x 1190 image give min(800/1600, 600/1200) = 0.5.
    ''' </summary>
    Public Sub FitTo(ByVal [Option] As ImageFit, ByVal Repaint As Boolean)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            If [Option] = ImageFit.BestFit Then
                ImgFit = ImageFit.BestFit
                Dim rc As Rectangle
                rc = New Rectangle(0, 0, Me.Width, Me.Height)
                Zoom = Math.Min(CType(rc.Width, Single) / CType(DisplayedBitmap.Width + 10, Single), CType(rc.Height, Single) / CType(DisplayedBitmap.Height + 10, Single))
                If Repaint Then UpdateZoom()

            End If
            If [Option] = ImageFit.FitToWidth Then
                ImgFit = ImageFit.FitToWidth
                Dim rc As Rectangle
                rc = New Rectangle(0, 0, Me.Width, Me.Height)
                ' Fit to width allows 50 pixels: an 800-pixel client and a 1550-pixel image give
                ' zoom 0.5.
                Zoom = CType(rc.Width, Single) / CType(DisplayedBitmap.Width + 50, Single)
                If Repaint Then UpdateZoom()

            End If
            If [Option] = ImageFit.OriginalSize Then
                ImgFit = ImageFit.OriginalSize

                Zoom = 1
                If Repaint Then UpdateZoom()

            End If

        End If
    End Sub
    Public Sub RotateRight()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            ' libgdiplus's RotateFlip goes wrong (or crashes) on a bitmap already painted: turn a fresh copy.
            DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)
            If (IsMultipage = True) Then
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                ' For multipage images the edited page is cloned into the page cache so the change
                ' survives moving to another page. Single-page images have no cache.
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()

            Else
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                UpdateNewImage()
            End If
            RaiseEvent ImageModified(SelectedPage)
        End If

    End Sub
    Public Sub RotateLeft()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            ' libgdiplus's RotateFlip goes wrong (or crashes) on a bitmap already painted: turn a fresh copy.
            DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)
            If (IsMultipage = True) Then
                ' A 180 rotation followed by a 90 rotation gives 270 clockwise, which is the same
                ' as 90 counterclockwise.
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()


            Else
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)
                UpdateNewImage()

            End If
            RaiseEvent ImageModified(SelectedPage)
        End If

    End Sub
    Public Sub Flip()
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Not (DisplayedBitmap Is Nothing) Then
            ' libgdiplus's RotateFlip goes wrong (or crashes) on a bitmap already painted: turn a fresh copy.
            DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)
            If (IsMultipage = True) Then
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()

            Else
                DisplayedBitmap.RotateFlip(RotateFlipType.Rotate180FlipNone)
                UpdateNewImage()

            End If
            RaiseEvent ImageModified(SelectedPage)
        End If

    End Sub
    Public Sub Mirror()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            ' libgdiplus's RotateFlip goes wrong (or crashes) on a bitmap already painted: turn a fresh copy.
            DisplayedBitmap = CType(DisplayedBitmap.Clone, Bitmap)
            If (IsMultipage = True) Then
                DisplayedBitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()
            Else
                DisplayedBitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
                UpdateNewImage()
            End If
            RaiseEvent ImageModified(SelectedPage)
        End If


    End Sub


    Public Sub NextPage()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            If (IsMultipage = True) Then
                ' On the last page nothing happens.
                If (SelectedPage < (N_Pages - 1)) Then
                    SelectedPage = SelectedPage + 1
                    ' A cached edit, when present, wins over the original frame.
                    Dim CachedPage As Integer = VerifyImage(SelectedPage)

                    If (CachedPage = -1) Then
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = Manager.GetSpecificPage(OriginalBitmap, SelectedPage)
                        FitTo(ImgFit, True)

                    Else
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = GetUpdatedImage(CachedPage)
                        FitTo(ImgFit, True)
                    End If
                End If
            End If
        End If

    End Sub
    Public Sub PreviousPage()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            If (IsMultipage = True) Then
                If (SelectedPage > 0) Then
                    SelectedPage = SelectedPage - 1
                    Dim CachedPage As Integer = VerifyImage(SelectedPage)

                    If (CachedPage = -1) Then
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = Manager.GetSpecificPage(OriginalBitmap, SelectedPage)
                        FitTo(ImgFit, True)

                    Else
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = GetUpdatedImage(CachedPage)
                        FitTo(ImgFit, True)
                    End If
                End If
            End If
        End If

    End Sub
    Private Sub DisplaySelectedPage(ByVal Page As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            If (IsMultipage = True) Then
                ' The check uses SelectedPage, which the Page setter has already set to Page. An
                ' out-of-range value is therefore kept in SelectedPage, but the display does not
                ' change.
                If (SelectedPage >= 0 And SelectedPage <= (N_Pages - 1)) Then

                    Dim CachedPage As Integer = VerifyImage(Page)

                    If (CachedPage = -1) Then
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = Manager.GetSpecificPage(OriginalBitmap, Page)
                        FitTo(ImgFit, True)

                    Else
                        DisplayedBitmap.Dispose()
                        DisplayedBitmap = GetUpdatedImage(CachedPage)
                        FitTo(ImgFit, True)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Needs EnabledGlass set to True first and at least one paint, because the magnifier source is
    ''' the image prescaled to the last painted Pwidth x Pheight. That makes glass coordinates match
    ''' screen coordinates minus Px and Py.
    ''' </summary>
    Public Sub OpenGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If IsGlassEnabled = False Then Exit Sub
        GlassBitmap = New Bitmap(Pwidth, Pheight)
        GlassBitmap.SetResolution(96, 96)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(GlassBitmap)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(DisplayedBitmap, New Rectangle(0, 0, Pwidth, Pheight))
        g.Dispose()

        If frame Is Nothing Then
            frame = New frmGlass
        Else
            If frame.IsDisposed Then
                frame = New frmGlass
            End If
        End If

        frame.FormBorderStyle = FormBorderStyle.FixedToolWindow
        ' The glass is hosted as a non-top-level child inside this control, not as a separate
        ' window.
        frame.TopLevel = False
        frame.Location = New Point(0, 0)
        frame.Visible = True
        Me.Controls.Add(frame)
        frame.BringToFront()

        ' AutoScroll stays off while the glass is open; CloseGlass turns it back on.
        Me.AutoScroll = False
        Me.Cursor = Cursors.Cross
        frame.Cursor = Cursors.Default


    End Sub

    ''' <summary>
    ''' Also clears IsGlassEnabled, so EnabledGlass must be set again before OpenGlass will reopen
    ''' the glass. Almost every operation calls this, so any edit or navigation closes the glass.
    ''' </summary>
    Public Sub CloseGlass()
        If Not (frame Is Nothing) Then
            If Not frame.IsDisposed Then
                frame.Close()
            End If
        End If

        IsGlassEnabled = False
        Me.AutoScroll = True

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Samples GlassBitmap starting 50 pixels left of and above the pointer, translated into the
    ''' drawn image's coordinates. The sample is the picture box size divided by the glass zoom, so
    ''' a 200-pixel box at zoom 2 shows 100 source pixels at double size.
    ''' </summary>
    Private Sub RepaintCroppedPicture()
        If IsGlassEnabled = False Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        If GlassBitmap Is Nothing Then Exit Sub

        tmpImgWidth = frame.pic.Width
        tmpImgHeight = frame.pic.Height

        Dim bmp As Bitmap = New Bitmap(tmpImgWidth, tmpImgHeight)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.DrawImage(GlassBitmap, New Rectangle(0, 0, tmpImgWidth, tmpImgHeight), (MouseX - 50) - Px + GlassOffset, (MouseY - 50) - Py + GlassOffset, CInt(tmpImgWidth / frame.Zoom), CInt(tmpImgHeight / frame.Zoom), GraphicsUnit.Pixel)
        g.Dispose()
        If frame.pic.Image IsNot Nothing Then frame.pic.Image.Dispose()
        frame.pic.Image = bmp
    End Sub

    Public Function GetDisplayedImage() As Bitmap
        If DisplayedBitmap Is Nothing Then Return Nothing
        Return DisplayedBitmap
    End Function
    Public Sub Close()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        OriginalBitmap = Nothing
        DisplayedBitmap = Nothing
        Me.Invalidate()

        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Private Sub DrawSelectionFrame(ByVal g As Graphics)
        Dim pt1, pt2 As Point

        pt1 = startW
        pt2 = endW
        NormalizePoints(pt1, pt2)

        Dim rc As Rectangle
        rc = New Rectangle(pt1.X, pt1.Y, pt2.X - pt1.X + 1, pt2.Y - pt1.Y + 1)
        ControlPaint.DrawReversibleFrame(rc, Color.White, FrameStyle.Dashed)

    End Sub
    Private Sub NormalizePoints(ByRef pt1 As Point, ByRef pt2 As Point)
        Dim p1, p2 As Point
        p1 = pt1
        p2 = pt2
        pt1.X = Math.Min(p1.X, p2.X)
        pt1.Y = Math.Min(p1.Y, p2.Y)
        pt2.X = Math.Max(p1.X, p2.X)
        pt2.Y = Math.Max(p1.Y, p2.Y)
    End Sub

    ''' <summary>
    ''' Appends pages StartPage through EndPage of New_Filename to the end of the current file.
    ''' Source is the file the pages come from, opened read-only; Target is the current file, opened
    ''' for writing. Both files must be TIFF. EndPage must be less than New_Filename's page count.
    ''' The displayed image is not reloaded afterward.
    ''' </summary>
    Public Sub AppendPage(ByVal New_Filename As String, ByVal StartPage As Integer, ByVal EndPage As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If ImageFileName = "" Then Exit Sub

        If StartPage > EndPage Then Exit Sub

        If Not OriginalBitmap Is Nothing Then

            ' In demo mode this only shows the message and exits.
            If v_init Then

                MsgBox("This function is limited in the demo mode!" + vbCrLf + "Only the first page will be appended." + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
                StartPage = 1
                EndPage = 1
                Exit Sub

            End If


            Dim Target As UInteger = 0
            Dim Target_FileType, Source_FileType As Integer
            Target_FileType = -1
            Source_FileType = -1

            Dim Source_Pages As Integer = 0

            Target_FileType = FreeImageAPI.FreeImage.GetFileType(FileName, 0)
            Source_FileType = FreeImageAPI.FreeImage.GetFileType(New_Filename, 0)
            Target = 0
            If (Target_FileType = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF And Source_FileType = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF) Then
                Dim i As Integer
                Dim Source As UInteger = 0
                Dim lockedPage As UInteger = 0
                Target = FreeImageAPI.FreeImage.OpenMultiBitmap(Target_FileType, FileName, False, False, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                Source = FreeImageAPI.FreeImage.OpenMultiBitmap(Source_FileType, New_Filename, False, True, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If (Target = 0) Or (Source = 0) Then
                    If Not (Target = 0) Then FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)
                    If Not (Source = 0) Then FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                    Exit Sub
                Else
                    Source_Pages = FreeImageAPI.FreeImage.GetPageCount(Source)
                    If EndPage > Source_Pages - 1 Then
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)
                        Exit Sub
                    Else
                        i = 0

                        For i = StartPage To EndPage
                            ' Each page is locked in the source file, appended, and unlocked with
                            ' no changes, so the source file is never modified.
                            lockedPage = FreeImageAPI.FreeImage.LockPage(Source, i)
                            FreeImageAPI.FreeImage.AppendPage(Target, lockedPage)
                            FreeImageAPI.FreeImage.UnlockPage(Source, lockedPage, False)
                        Next
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)

                    End If
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Inserts pages StartPage through EndPage of New_Filename into the current file at Begin_At.
    ''' Each page goes in at the same index, so they end up in reverse order: pages 0 to 2 at index
    ''' 1 appear as 2, 1, 0 starting at index 1. Begin_At is checked against the currently loaded
    ''' page count.
    ''' </summary>
    Public Sub InsertPage(ByVal New_Filename As String, ByVal StartPage As Integer, ByVal EndPage As Integer, ByVal Begin_At As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If ImageFileName = "" Then Exit Sub

        If StartPage > EndPage Then Exit Sub
        If Begin_At > (N_Pages - 1) Then Exit Sub

        If Not OriginalBitmap Is Nothing Then

            If v_init Then

                MsgBox("This function is limited in the demo mode!" + vbCrLf + "Only one page will be inserted." + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
                StartPage = 1
                EndPage = 1
                Exit Sub

            End If


            Dim Target_FileType, Source_FileType As Integer
            Target_FileType = -1
            Source_FileType = -1

            Dim Source_Pages As Integer = 0

            Target_FileType = FreeImageAPI.FreeImage.GetFileType(FileName, 0)
            Source_FileType = FreeImageAPI.FreeImage.GetFileType(New_Filename, 0)
            If (Target_FileType = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF And Source_FileType = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF) Then
                Dim i As Integer
                Dim Target As UInteger = 0
                Dim Source As UInteger = 0
                Dim lockedPage As UInteger = 0
                Target = FreeImageAPI.FreeImage.OpenMultiBitmap(Target_FileType, FileName, False, False, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                Source = FreeImageAPI.FreeImage.OpenMultiBitmap(Source_FileType, New_Filename, False, True, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                If (Target = 0) Or (Source = 0) Then
                    If Not (Target = 0) Then FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)
                    If Not (Source = 0) Then FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                    Exit Sub
                Else
                    Source_Pages = FreeImageAPI.FreeImage.GetPageCount(Source)
                    If EndPage > Source_Pages - 1 Then
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)

                        Exit Sub
                    Else
                        i = 0

                        For i = StartPage To EndPage
                            lockedPage = FreeImageAPI.FreeImage.LockPage(Source, i)
                            FreeImageAPI.FreeImage.InsertPage(Target, Begin_At, lockedPage)
                            FreeImageAPI.FreeImage.UnlockPage(Source, lockedPage, False)
                        Next
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
                        FreeImageAPI.FreeImage.CloseMultiBitmap(Target, 0)
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Removes the page from the file on disk only. The loaded bitmap, page count and page cache
    ''' keep the old pages until the image is reloaded.
    ''' </summary>
    Public Sub DeletePage(ByVal Page As Integer)
        If v_init Then

            MsgBox("This function is not avaliable in the demo mode!" + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub

        End If
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If ImageFileName = "" Then Exit Sub
        If Page < 0 Then Exit Sub
        If Not (IsMultipage) Then Exit Sub

        If Not OriginalBitmap Is Nothing Then
            If Page <= (N_Pages - 1) Then

                Dim Source As UInteger = 0
                Source = FreeImageAPI.FreeImage.OpenMultiBitmap(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF, FileName, False, False, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
                FreeImageAPI.FreeImage.DeletePage(Source, Page)
                FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)

            End If
        End If

    End Sub


    ''' <summary>
    ''' FreeImage.MovePage takes the target index before the source index. Only the file on disk
    ''' changes.
    ''' </summary>
    Public Sub MovePage(ByVal SourcePage As Integer, ByVal TargetPage As Integer)
        If v_init Then

            MsgBox("This function is not avaliable in the demo mode!" + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub

        End If
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If ImageFileName = "" Then Exit Sub
        If Page < 0 Then Exit Sub
        If Not (IsMultipage) Then Exit Sub

        If Not OriginalBitmap Is Nothing Then
            Dim Source As UInteger = 0
            Source = FreeImageAPI.FreeImage.OpenMultiBitmap(FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF, ImageFileName, False, False, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
            If Not (Source = 0) Then
                FreeImageAPI.FreeImage.MovePage(Source, TargetPage, SourcePage)

                FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
            Else
                Exit Sub
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns 0 for files that are not TIFF and for files that cannot be opened. The file is
    ''' opened read-only.
    ''' </summary>
    Public Function GetPageCount(ByVal Filename As String) As Integer
        Dim Source As UInteger = 0
        Dim Source_FileType As Integer = -1
        Dim Source_Pages As Integer = 0

        Source_FileType = FreeImageAPI.FreeImage.GetFileType(Filename, 0)
        If Not (Source_FileType = FreeImageAPI.FREE_IMAGE_FORMAT.FIF_TIFF) Then Return 0

        Source = FreeImageAPI.FreeImage.OpenMultiBitmap(Source_FileType, Filename, False, True, True, FreeImageAPI.FREE_IMAGE_LOAD_FLAGS.DEFAULT)
        If Not (Source = 0) Then
            Source_Pages = FreeImageAPI.FreeImage.GetPageCount(Source)
            FreeImageAPI.FreeImage.CloseMultiBitmap(Source, 0)
            Return Source_Pages
        Else
            Return 0
        End If

    End Function


    Public Sub DeskewImage()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Not (DisplayedBitmap Is Nothing) Then
            Dim bmp, bmp2 As Bitmap
            Dim Skew As Deskew
            Dim Angle As Double
            ' Images that are not 1bpp are first redrawn into a 24bpp copy. A 1bpp image is cloned
            ' as it is.
            If Not (DisplayedBitmap.PixelFormat = Imaging.PixelFormat.Format1bppIndexed) Then
                bmp2 = Transform_24bpp(DisplayedBitmap)
            Else
                bmp2 = CType(DisplayedBitmap.Clone, Bitmap)
            End If
            ' The angle is estimated on a copy scaled to 20% in each direction. For example, 2480
            ' x 3508 becomes 496 x 702, which cuts the GetPixel work by 25 times. The angle is
            ' independent of scale, so it applies directly to the full-size copy.
            bmp = New Bitmap(bmp2, CInt(0.2F * bmp2.Width), CInt(0.2F * bmp2.Height))
            Skew = New Deskew(bmp)
            Angle = Skew.GetSkewAngle
            ' Rotating by the negative of the measured angle turns the page back toward level.
            bmp2 = RotateImage(bmp2, -Angle)
            DisplayedBitmap = CType(bmp2.Clone, Bitmap)

            If (IsMultipage = True) Then
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()

            Else

                UpdateNewImage()
            End If
            bmp2.Dispose()
            bmp2 = Nothing
            bmp.Dispose()
            bmp = Nothing
            RaiseEvent ImageModified(SelectedPage)
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If



    End Sub


    ''' <summary>
    ''' Copying through New Bitmap gives a 32bpp image, which is what the reads below rely on: 4
    ''' bytes per pixel with blue, green and red at offsets 0, 1 and 2. A pixel counts as content
    ''' only when all three channels are below 250.
    ''' </summary>
    Public Sub AutoCropImage()
        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub


        Dim g As System.Drawing.Graphics
        Dim rc As System.Drawing.Rectangle
        Dim bmp2 As System.Drawing.Bitmap
        Dim m As Integer
        Dim st As Integer
        bmp2 = New Bitmap(DisplayedBitmap)
        bmp2.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)


        Dim bmData As System.Drawing.Imaging.BitmapData

        rc = New Rectangle(0, 0, bmp2.Width, bmp2.Height)

        bmData = bmp2.LockBits(rc, System.Drawing.Imaging.ImageLockMode.[ReadOnly], bmp2.PixelFormat)


        Dim CropTop As Integer = -1
        Dim CropBottom As Integer
        Dim CropLeft As Integer = -1
        Dim CropRight As Integer

        For m = 0 To bmp2.Height - 1
            For i As Integer = 0 To bmp2.Width - 1

                st = m * bmData.Stride + i * 4


                Dim c As Color = Color.FromArgb(System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, st + 2), System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, st + 1), System.Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, st))

                If c.R < 250 And c.G < 250 And c.B < 250 Then

                    If CropLeft < 0 Then CropLeft = i
                    If i < CropLeft Then CropLeft = i
                    If CropTop < 0 Then CropTop = m
                    If CropRight <= bmp2.Width And CropRight < i Then CropRight = i
                    If CropBottom <= bmp2.Height And CropBottom < m Then CropBottom = m
                End If

            Next
        Next

        bmp2.UnlockBits(bmData)
        ' A blank page has nothing to crop to.
        If CropTop < 0 Then bmp2.Dispose() : Exit Sub

        Dim w, h As Integer

        w = CropRight - CropLeft + 1
        h = CropBottom - CropTop + 1


        Dim b As System.Drawing.Bitmap
        b = New Bitmap(w, h)

        b.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)

        g = System.Drawing.Graphics.FromImage(b)
        g.DrawImage(bmp2, New Rectangle(0, 0, b.Width, b.Height), CropLeft, CropTop, b.Width, b.Height, GraphicsUnit.Pixel)
        bmp2.Dispose()
        g.Dispose()
        DisplayedBitmap = CType(b.Clone, Bitmap)

        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()


    End Sub

    ''' <summary>
    ''' Needs SetCropSelection True and a finished selection. The size counts both corners, so start
    ''' (10,10) and ends (109,59) give 100 x 50.
    ''' </summary>
    Public Sub CropImage()
        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If (IsCropping = True) And (HasSelection = True) Then


            Dim b As System.Drawing.Bitmap
            Dim g As System.Drawing.Graphics

            b = New Bitmap(ends.X - start.X + 1, ends.Y - start.Y + 1)
            b.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)

            g = Graphics.FromImage(b)
            g.DrawImage(DisplayedBitmap, New Rectangle(0, 0, b.Width, b.Height), Selection_Rectangle.X, Selection_Rectangle.Y, b.Width, b.Height, GraphicsUnit.Pixel)
            g.Dispose()
            DisplayedBitmap = CType(b.Clone, Bitmap)
            b.Dispose()
            b = Nothing
            IsCropping = False
            HasSelection = False

            If (IsMultipage = True) Then
                UpdateTable(SelectedPage, DisplayedBitmap)
                UpdateNewImage()

            Else
                UpdateNewImage()

            End If
            RaiseEvent ImageModified(SelectedPage)
            GC.WaitForPendingFinalizers()
            GC.Collect()

            HasSelection = False
            IsCropping = False
        End If
    End Sub

    ''' <summary>
    ''' Paints the selection white on a 24bpp copy, so an indexed image comes back as 24bpp. GDI+
    ''' cannot create a Graphics on indexed pixel formats.
    ''' </summary>
    Public Sub ClearSelection()
        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If HasSelection = False Then Exit Sub


        Dim g As System.Drawing.Graphics
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        g = System.Drawing.Graphics.FromImage(bmp2)
        g.FillRectangle(Brushes.White, Selection_Rectangle)
        g.Dispose()
        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing

        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()

        HasSelection = False
    End Sub


    ''' <summary>
    ''' Every filter works on a 24bpp copy. The displayed image is replaced only when the filter
    ''' returns True, so a failed filter leaves it unchanged.
    ''' </summary>
    Public Sub Filter_GrayScale()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Grayscale(bmp2)) Then Exit Sub
        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Invert()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Invert(bmp2)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then

            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Brightness(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Brightness and contrast accept -100 to 100, and the method returns without change
        ' outside that range.
        If Value < -100 Or Value > 100 Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Brightness(bmp2, Value)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Contrast(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If Value < -100 Or Value > 100 Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Contrast(bmp2, Value)) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else
            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Gama(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        If Red < 2 Or Red > 5 Then Exit Sub
        If Green < 2 Or Green > 5 Then Exit Sub
        If Blue < 2 Or Blue > 5 Then Exit Sub


        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.Gamma(bmp2, Red, Green, Blue)) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Color(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        ' Per-channel offsets are limited to -255 to 255.
        If Red < -255 Or Red > 255 Then Exit Sub
        If Green < -255 Or Green > 255 Then Exit Sub
        If Blue < -255 Or Blue > 255 Then Exit Sub


        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.Color(bmp2, Red, Green, Blue)) Then Exit Sub



        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Smooth()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub

        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.Smooth(bmp2, 1)) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_GaussianBlur()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.GaussianBlur(bmp2, 4)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_MeanRemoval()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.MeanRemoval(bmp2, 9)) Then Exit Sub
        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then

            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Sharpen()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.Sharpen(bmp2, 11)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EmbossLaplacian()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.EmbossLaplacian(bmp2)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeDetectQuick()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.EdgeDetectQuick(bmp2)) Then Exit Sub
        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing

        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_RandomJitter()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.RandomJitter(bmp2, 5)) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Swirl(Optional ByVal AntiAlias As Boolean = False)

        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)


        If Not (Filters.Swirl(bmp2, 0.04, AntiAlias)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Sphere(Optional ByVal AntiAlias As Boolean = False)

        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)


        If Not (Filters.Sphere(bmp2, AntiAlias)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_TimeWrap(Optional ByVal AntiAlias As Boolean = False)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.Ripple(bmp2, 15.0R, AntiAlias)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Moire()
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Moire(bmp2, 3)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Water(Optional ByVal AntiAlias As Boolean = False)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Water(bmp2, 15.0R, AntiAlias)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_Pixelate(Optional ByVal Grid As Boolean = False)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Pixelate(bmp2, 15S, Grid)) Then Exit Sub
        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeKirsh(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        ' The 1 to 255 limit keeps CByte from overflowing, and 0 is rejected.
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.MathFilter(bmp2, 1S, CByte(Value))) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()

        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgePrewitt(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.MathFilter(bmp2, 2S, CByte(Value))) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()

        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeSobell(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.MathFilter(bmp2, 3S, CByte(Value))) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()


        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeHorizontal()
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.S_EdgesVert(bmp2)) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()

        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeVertical()
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)

        If Not (Filters.S_EdgesHor(bmp2)) Then Exit Sub


        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeHomogenity(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.Homogenity(bmp2, CByte(Value))) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeDifference(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.S_EdgesDirect(bmp2, CByte(Value))) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
    Public Sub Filter_EdgeEnhance(ByVal Value As Integer)
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Value <= 0 Or Value > 255 Then Exit Sub
        If DisplayedBitmap Is Nothing Then Exit Sub
        Dim bmp2 As System.Drawing.Bitmap
        bmp2 = Transform_24bpp(DisplayedBitmap)
        If Not (Filters.EdgeEnhance(bmp2, CByte(Value))) Then Exit Sub

        DisplayedBitmap = CType(bmp2.Clone, Bitmap)
        bmp2.Dispose()
        bmp2 = Nothing
        If (IsMultipage = True) Then
            UpdateTable(SelectedPage, DisplayedBitmap)
            UpdateNewImage()

        Else

            UpdateNewImage()
        End If
        RaiseEvent ImageModified(SelectedPage)
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
#End Region

#Region "Convert Pixel Format Functions"
    ''' <summary>
    ''' Copies any format into a new 24bpp bitmap with the same DPI. The explicit size in
    ''' DrawImage prevents rescaling when the source DPI differs from the target's.
    ''' </summary>
    Private Function Transform_24bpp(ByVal bm As Bitmap) As Bitmap

        Dim bmp As Bitmap

        bmp = New Bitmap(bm.Width, bm.Height, Imaging.PixelFormat.Format24bppRgb)
        bmp.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)
        Dim g As Graphics
        g = Graphics.FromImage(bmp)
        g.DrawImage(bm, 0, 0, bm.Width, bm.Height)

        g.Dispose()
        Return bmp
    End Function
#End Region

#Region "Print and Save Functions"

    Public Sub Print()
        If v_init Then

            MsgBox("This function is not avaliable in the demo mode!" + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub

        End If
        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Not (OriginalBitmap Is Nothing) Then
            ' Demo mode blocks printing before any state is touched.
            Dim prn As New Print
            prn.PrintImage(N_Pages, False)


        End If
    End Sub
    Public Sub PrintSelectedPage()
        If v_init Then

            MsgBox("This function is not avaliable in the demo mode!" + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Exit Sub

        End If

        HasSelection = False
        IsCropping = False

        CloseGlass()

        If Not (DisplayedBitmap Is Nothing) Then


            Dim prn As New Print
            prn.PrintImage(0, False)


        End If
    End Sub

    ''' <summary>
    ''' Three paths. A multipage export writes all pages into one PDF at Output. A single-page
    ''' export needs Output to be an existing folder and writes one PDF per page, with names from
    ''' Manager.GetImageNumber. SelectedPage writes only the displayed page. The IsMultipage and
    ''' SelectedPage parameters hide the fields of the same names.
    ''' </summary>
    Public Sub Export_To_PDF(ByVal Output As String, ByVal IsMultipage As Boolean, Optional ByVal SelectedPage As Boolean = False)

        If OriginalBitmap Is Nothing Then Exit Sub

        ' In demo mode, a 24bpp copy of the displayed page with the demo label drawn on it is
        ' exported alone.
        If v_init Then

            MsgBox("This function is limited in demo mode!" + vbCrLf + "Only the first page will be exported with a label." + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Dim g As Graphics
            Dim Bmp2 As Bitmap
            Dim sBrush As SolidBrush
            sBrush = New SolidBrush(Color.Black)
            Bmp2 = Transform_24bpp(DisplayedBitmap)
            g = Graphics.FromImage(Bmp2)
            g.DrawString("ImgEdit - Demo" + vbCrLf + "www.cyrania.com", New Font("Arial", 14, FontStyle.Bold), sBrush, 10, 10)
            g.Dispose()
            Export_To_PDF(Output, Bmp2, True)
            Exit Sub

        End If
        If SelectedPage = False Then
            If IsMultipage Then
                If Not (Output = "") Then

                    Export_To_PDF(Output, OriginalBitmap, True)

                End If

            Else
                If IO.Directory.Exists(Output) Then Export_To_PDF(Output, OriginalBitmap, False)


            End If
        Else
            If Not (Output = "") Then

                Export_To_PDF(Output, DisplayedBitmap, True)

            End If
        End If

    End Sub


    Private Function Export_To_PDF(ByVal Output As String, ByVal bmp As Bitmap, ByVal IsMultipage As Boolean) As Boolean
        If IsMultipage = False Then
            If bmp Is Nothing Then Exit Function

            Dim i As Integer = 0
            Dim DpiX As Integer = 0
            Dim DpiY As Integer = 0
            Dim pageWidth As Single = 0

            Dim pageHeight As Double = 0

            Dim pg As Bitmap = Nothing
            Dim Pages As Integer = Manager.GetPagesCount(bmp)

            Dim Temp_filename As String = ""
            For i = 0 To Pages - 1

                Temp_filename = Manager.GetImageNumber(Output)
                If Temp_filename = "" Then Exit Function

                Dim doc As New PdfSharp.Pdf.PdfDocument

                If arrManagment(i) Is Nothing Then
                    pg = Manager.GetSpecificPage(bmp, i)
                Else
                    pg = CType(arrManagment(i).clone, Bitmap)
                End If
                DpiX = CInt(pg.HorizontalResolution)
                DpiY = CInt(pg.VerticalResolution)
                ' Page size in centimetres is pixels * 2.54 / dpi, rounded to one decimal through
                ' the format string. 2480 pixels at 300 dpi gives 20.997, so 21 cm. 1700 pixels at
                ' 200 dpi gives 21.59, so 21.6 cm.
                pageWidth = Format((pg.Width * 2.54 / DpiX), "##.#")
                pageHeight = Format((pg.Height * 2.54 / DpiY), "##.#")
                Dim p As PdfSharp.Pdf.PdfPage = doc.AddPage

                p.Height = PdfSharp.Drawing.XUnit.FromCentimeter(pageHeight)
                p.Width = PdfSharp.Drawing.XUnit.FromCentimeter(pageWidth)

                Dim gfx As PdfSharp.Drawing.XGraphics

                gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(p)

                gfx.DrawImage(XImageFromBitmap(pg), 0, 0)
                ' Clears the cached edit for this page once it is exported. After that the page is
                ' read from the source bitmap again.
                arrManagment(i) = Nothing
                ' Progress reports the last page index and then the current one, so 5 pages report
                ' (4,0) through (4,4).
                RaiseEvent SaveMultipageProgress(Pages - 1, i)
                doc.Save(Output & Temp_filename & ".pdf")
                doc.Dispose()
                doc = Nothing

            Next
        Else
            If bmp Is Nothing Then Exit Function

            Dim i As Integer = 0
            Dim DpiX As Integer = 0
            Dim DpiY As Integer = 0
            Dim pageWidth As Single = 0
            Dim pageHeight As Double = 0
            Dim pg As Bitmap = Nothing
            Dim Pages As Integer = Manager.GetPagesCount(bmp)
            For i = 0 To Pages - 1

                ' Only OriginalBitmap's pages have their edits in arrManagment; the displayed page
                ' (or the demo copy) is exported as it is and leaves the page edits alone.
                If arrManagment(i) Is Nothing Or Not bmp Is OriginalBitmap Then
                    pg = Manager.GetSpecificPage(bmp, i)
                Else
                    pg = CType(arrManagment(i).clone, Bitmap)
                End If

                ' The first page creates the file, replacing any existing one. Each later page
                ' reopens it in Modify mode, adds the page, and saves, so the file is rewritten
                ' once per page.
                If i = 0 Then
                    Dim doc As New PdfSharp.Pdf.PdfDocument

                    DpiX = CInt(pg.HorizontalResolution)
                    DpiY = CInt(pg.VerticalResolution)

                    pageWidth = Format((pg.Width * 2.54 / DpiX), "##.#")

                    pageHeight = Format((pg.Height * 2.54 / DpiY), "##.#")

                    Dim p As PdfSharp.Pdf.PdfPage = doc.AddPage

                    p.Height = PdfSharp.Drawing.XUnit.FromCentimeter(pageHeight)
                    p.Width = PdfSharp.Drawing.XUnit.FromCentimeter(pageWidth)

                    Dim gfx As PdfSharp.Drawing.XGraphics

                    gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(p)

                    gfx.DrawImage(XImageFromBitmap(pg), 0, 0)

                    doc.Save(Output)
                    doc.Dispose()
                    doc = Nothing

                Else
                    Dim DocOriginal As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(Output, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)

                    DpiX = CInt(pg.HorizontalResolution)
                    DpiY = CInt(pg.VerticalResolution)
                    pageWidth = Format((pg.Width * 2.54 / DpiX), "##.#")
                    pageHeight = Format((pg.Height * 2.54 / DpiY), "##.#")

                    Dim p As PdfSharp.Pdf.PdfPage = DocOriginal.AddPage

                    p.Height = PdfSharp.Drawing.XUnit.FromCentimeter(pageHeight)
                    p.Width = PdfSharp.Drawing.XUnit.FromCentimeter(pageWidth)

                    Dim gfx As PdfSharp.Drawing.XGraphics

                    gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(p)

                    gfx.DrawImage(XImageFromBitmap(pg), 0, 0)

                    DocOriginal.Save(Output)
                    DocOriginal.Dispose()
                    DocOriginal = Nothing
                End If
                If bmp Is OriginalBitmap Then arrManagment(i) = Nothing
                RaiseEvent SaveMultipageProgress(Pages - 1, i)
            Next
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If

    End Function

    ''' <summary>
    ''' PDFsharp takes the page as a PNG stream.
    ''' </summary>
    Private Function XImageFromBitmap(ByVal pg As Bitmap) As PdfSharp.Drawing.XImage
        Dim ms As New MemoryStream
        pg.Save(ms, Imaging.ImageFormat.Png)
        Return PdfSharp.Drawing.XImage.FromStream(ms)
    End Function
#End Region

#Region "OCR Functions"
    ''' <summary>
    ''' Only one OCR run at a time. The image, or the selected region, is saved in the program
    ''' folder as a 1bpp BMP, and ocr.exe is started there with "&lt;name&gt;.bmp &lt;name&gt;".
    ''' </summary>
    Public Sub OCR_Image()
        If DisplayedBitmap Is Nothing Then Exit Sub

        If IsOCRWorking Then Exit Sub

        Dim FilesExists As Boolean = False
        Dim OCR_Bmp As Bitmap = Nothing

        While True
            FilesExists = False
            ' The base name is day, minute, second and millisecond joined together. Any existing
            ' file with that base name is deleted and a new name is tried until none of the four
            ' files exists. Exceptions restart the loop.
            WorkingFile = Now.Day & Now.Minute & Now.Second & Now.Millisecond
            Try
                If IO.File.Exists(appPath & WorkingFile & ".bmp") = True Then
                    FilesExists = True

                    IO.File.Delete(appPath & WorkingFile & ".bmp")

                End If

                If IO.File.Exists(appPath & WorkingFile & ".raw") = True Then
                    FilesExists = True

                    IO.File.Delete(appPath & WorkingFile & ".raw")

                End If

                If IO.File.Exists(appPath & WorkingFile & ".txt") = True Then
                    FilesExists = True

                    IO.File.Delete(appPath & WorkingFile & ".txt")

                End If

                If IO.File.Exists(appPath & WorkingFile & ".map") = True Then
                    FilesExists = True

                    IO.File.Delete(appPath & WorkingFile & ".map")

                End If


                If FilesExists = False Then Exit While

            Catch ex As Exception
            End Try
        End While

        If HasSelection = True Then

            Dim b As System.Drawing.Bitmap
            Dim g As System.Drawing.Graphics

            b = New Bitmap(ends.X - start.X + 1, ends.Y - start.Y + 1)
            b.SetResolution(DisplayedBitmap.HorizontalResolution, DisplayedBitmap.VerticalResolution)

            g = Graphics.FromImage(b)
            g.DrawImage(DisplayedBitmap, New Rectangle(0, 0, b.Width, b.Height), Selection_Rectangle.X, Selection_Rectangle.Y, b.Width, b.Height, GraphicsUnit.Pixel)
            g.Dispose()

            OCR_Bmp = Manager.Transform_1bpp(b)

        Else
            OCR_Bmp = Manager.Transform_1bpp(CType(DisplayedBitmap.Clone, Bitmap))
        End If
        OCR_Bmp.Save(appPath & WorkingFile & ".bmp", System.Drawing.Imaging.ImageFormat.Bmp)


        OCR_Bmp.Dispose()
        OCR_Bmp = Nothing

        Threading.Thread.Sleep(1000)

        ' The flag is set before the process starts and cleared by OCR_Task_Completed.
        IsOCRWorking = True

        Dim p As New Process
        ' Exited is raised on a thread-pool thread because no SynchronizingObject is set.
        ' OCR_Completed therefore fires off the UI thread, and handlers that touch controls need
        ' Invoke.
        AddHandler p.Exited, AddressOf OCR_Task_Completed
        p.StartInfo.Arguments = WorkingFile & ".bmp " & WorkingFile
        p.EnableRaisingEvents = True
        p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
        p.StartInfo.FileName = "ocr.exe"
        p.StartInfo.WorkingDirectory = appPath
        Try
            p.Start()
        Catch ex As Exception
            ' No run started, so none will clear the flag.
            IsOCRWorking = False
            Throw
        End Try
        p.PriorityBoostEnabled = True
        p.PriorityClass = ProcessPriorityClass.Normal
    End Sub
    ''' <summary>
    ''' Reads the recognised text from the .txt output, then deletes the temporary files and the
    ''' engine's log. Each deletion failure is ignored separately, so one locked file does not stop
    ''' the others.
    ''' </summary>
    Private Sub OCR_Task_Completed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim timerCount As Integer
        Dim OCRText As String = ""
        timerCount = 0
        Do While timerCount < 3

            Threading.Thread.Sleep(1000)
            If IO.File.Exists(appPath & WorkingFile & ".map") = True Then
                Exit Do


            End If

            timerCount += 1
        Loop

        IsOCRWorking = False
        Dim fs As New FileStream(appPath & WorkingFile & ".txt", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As New StreamReader(fs)
        sr.BaseStream.Seek(0, SeekOrigin.Begin)
        OCRText = sr.ReadToEnd()
        sr.Dispose()
        sr = Nothing
        fs.Dispose()
        fs = Nothing
        Try
            If IO.File.Exists(appPath & WorkingFile & ".bmp") = True Then
                IO.File.Delete(appPath & WorkingFile & ".bmp")


            End If

        Catch ex As Exception
        End Try
        Try
            If IO.File.Exists(appPath & WorkingFile & ".raw") = True Then
                IO.File.Delete(appPath & WorkingFile & ".raw")


            End If

        Catch ex As Exception
        End Try

        Try
            If IO.File.Exists(appPath & WorkingFile & ".map") = True Then
                IO.File.Delete(appPath & WorkingFile & ".map")


            End If

        Catch ex As Exception
        End Try

        Try
            If IO.File.Exists(appPath & WorkingFile & ".txt") = True Then
                IO.File.Delete(appPath & WorkingFile & ".txt")


            End If

        Catch ex As Exception
        End Try

        Try
            If IO.File.Exists(appPath & "tesseract.log") = True Then
                IO.File.Delete(appPath & "tesseract.log")

            End If


        Catch ex As Exception
        End Try
        ' This turns off the cross-thread check for all controls in the process, not just this
        ' one.
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        RaiseEvent OCR_Completed(OCRText)

    End Sub
#End Region

#Region "Annotations"


    ''' <summary>
    ''' Places the note at the current selection rectangle and takes its size. A cancelled dialog
    ''' adds nothing.
    ''' </summary>
    Private Sub AddNote()

        Dim p As GraphicObject
        Dim s As String = ""
        Dim fnt As Font = Nothing
        Dim clr As Color = Color.Black
        Dim Note_Ctrl As New frmAddNote
        Dim Result As DialogResult = Note_Ctrl.ShowDialog

        If Not Result = Windows.Forms.DialogResult.OK Then

            Me.Invalidate()
            Exit Sub
        End If
        fnt = Note_Ctrl.Selected_Font
        clr = Note_Ctrl.Selected_Color
        s = Note_Ctrl.Note

        p = New TextGraphic(Selection_Rectangle.X, Selection_Rectangle.Y, s, fnt, clr)
        With p

            .Rotation = 0.0F

            .Height = Selection_Rectangle.Height
            .Width = Selection_Rectangle.Width
            .AutoSize = False

        End With
        If Not p Is Nothing Then
            drawingObjects.Add(p)
            Me.Invalidate()
        End If

    End Sub

    Public Enum Annotation_Type
        None
        Note
        Stamp
        Filled_Rectangle
        Hollow_Rectangle
        Zone
        Elipse
        Line
        Image
    End Enum

    ''' <summary>
    ''' Add annotations like noted, lines, rectangles with certain colors and patterns.
    ''' </summary>
    Public Sub Add_Annotation(ByVal Ann_Type As Annotation_Type)
        ' Starting a new annotation leaves edit mode and selection mode.
        IsEditAnnotationEnabled = False
        AnnotationType = Ann_Type
        Me.Cursor = Cursors.IBeam
        IsCropping = False
        IsSelection = False


    End Sub

    Private IsEditAnnotationEnabled As Boolean
    Private AnnotationType As Annotation_Type

    Public Sub Edit_Annotations()
        AnnotationType = Annotation_Type.None
        Me.Cursor = Cursors.Default
        IsCropping = False
        IsSelection = False
        ' In edit mode the mouse hit-tests, drags and rotates existing annotations instead of
        ' making a selection.
        IsEditAnnotationEnabled = True



    End Sub

    Private Event Annotations_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

    Private Event Annotations_StatusUpdate(ByVal sender As Object, _
                    ByVal e As StatusUpdateEventArgs)
    Private DraggingAnnotations, selectionDragging, rotating As Boolean
    Private startingRotation, originalRotation As Single
    Private selectionRect As System.Drawing.Rectangle
    Private m_SurfaceBounds, m_SurfaceMargins As Rectangle
    Private m_HorizRes, m_VertRes As Integer
    Private m_ShowGrid As Boolean
    Private m_NonPrintingAreaColor, m_GridColor As Color
    Private m_GridSize As Single
    Private m_GridLineWidth, m_MarginLineWidth As Integer
    Private Const MinimumGridSize As Single = 20.0F
    Private m_MarginColor As Color
    Public Enum Border
        None
        FixedSingle
    End Enum

    Friend Overridable Property SurfaceBounds() As Rectangle

        Get
            Return m_SurfaceBounds
        End Get
        Set(ByVal Value As Rectangle)
            m_SurfaceBounds = Value
            Me.Invalidate()
        End Set

    End Property
    Friend Overridable Property SurfaceMargins() As Rectangle

        Get
            Return m_SurfaceMargins
        End Get
        Set(ByVal Value As Rectangle)
            m_SurfaceMargins = Value
        End Set

    End Property
    Private m_SelectedObject As GraphicObject
    Private dragOffset As System.Drawing.Point
    Private m_Zoom As Single
    Private m_drawingObjects As GraphicObjectCollection
    Friend Overridable ReadOnly Property drawingObjects() As GraphicObjectCollection
        Get
            Return m_drawingObjects
        End Get

    End Property
    Friend Overridable Property MarginColor() As Color
        Get
            Return m_MarginColor
        End Get
        Set(ByVal Value As Color)
            m_MarginColor = Value
        End Set
    End Property


    Friend Overridable Property MarginLineWidth() As Integer
        Get
            Return m_MarginLineWidth
        End Get
        Set(ByVal Value As Integer)

            ' Zero or a negative width throws.
            If (Value > 0) Then

                m_MarginLineWidth = Value
            Else

                Throw New _
                   ArgumentOutOfRangeException("MarginLineWidth", "MarginLineWidth must be greater than zero")
            End If

        End Set
    End Property


    Friend Overridable Property NonPrintingAreaColor() As Color
        Get
            Return m_NonPrintingAreaColor
        End Get
        Set(ByVal Value As Color)
            m_NonPrintingAreaColor = Value
        End Set
    End Property



    Protected Function ConvertToHPixels(ByVal value As Single) As Single

        Return (value * m_HorizRes)

    End Function

    Protected Function ConvertToVPixels(ByVal value As Single) As Single

        Return (value * m_VertRes)

    End Function

    ''' <summary>
    ''' Input is in hundredths of an inch, scaled by the last recorded DPI. 100 at 96 dpi gives 96
    ''' pixels.
    ''' </summary>
    Protected Function ConvertToPixels(ByVal rect As Rectangle) As Rectangle
        Dim ConvertedRect As New _
           Rectangle(CInt(Me.ConvertToHPixels(CSng(rect.X / 100.0R))), _
                     CInt(Me.ConvertToVPixels(CSng(rect.Y / 100.0R))), _
                     CInt(Me.ConvertToHPixels(CSng(rect.Width / 100.0R))), _
                     CInt(Me.ConvertToVPixels(CSng(rect.Height / 100.0R))))
        Return ConvertedRect
    End Function

    Protected Function ZoomRectangle(ByVal originalRect As Rectangle) As Rectangle

        Dim ZoomedRect As New _
           Rectangle(CInt(originalRect.X * Zoom), _
                     CInt(originalRect.Y * Zoom), _
                     CInt(originalRect.Width * Zoom), _
                     CInt(originalRect.Height * Zoom))

        Return ZoomedRect

    End Function


    Protected Function DeZoomRectangle(ByVal originalRect As Rectangle) _
          As Rectangle

        Dim ZoomedRect As New _
                 Rectangle(CInt(originalRect.X / Zoom), _
                           CInt(originalRect.Y / Zoom), _
                           CInt(originalRect.Width / Zoom), _
                           CInt(originalRect.Height / Zoom))

        Return ZoomedRect

    End Function

    Protected Overridable Sub DrawMargins(ByVal g As Graphics)

        Dim ZoomedRect As Rectangle = ZoomRectangle(ConvertToPixels(m_SurfaceMargins))
        Dim Pen As New Pen(m_MarginColor)
        Pen.DashStyle = Drawing2D.DashStyle.Dash
        Pen.Width = m_MarginLineWidth
        g.DrawRectangle(Pen, ZoomedRect)

    End Sub

    Private Sub DrawSelectionRectangle(ByVal g As Graphics, ByVal selectionRect As Rectangle)

        Dim ZoomedRect As Rectangle
        Dim SelectBrush As New SolidBrush(Color.FromArgb(75, Color.Gray))

        ZoomedRect.Size = selectionRect.Size

        If (selectionRect.Width < 0) Then
            ZoomedRect.X = selectionRect.X - ZoomedRect.Width
        Else
            ZoomedRect.X = selectionRect.X
        End If

        If (selectionRect.Height < 0) Then
            ZoomedRect.Y = selectionRect.Y - ZoomedRect.Height
        Else
            ZoomedRect.Y = selectionRect.Y
        End If
        g.FillRectangle(SelectBrush, ZoomedRect)

    End Sub

    ''' <summary>
    ''' This overload uses the scroll position, not the centering offset from OnPaint.
    ''' </summary>
    Private Function gscTogoc(ByVal gsPT As System.Drawing.Point) As _
                             System.Drawing.Point

        Dim goPT As New System.Drawing.Point

        goPT.X = CInt((gsPT.X - Me.AutoScrollPosition.X) / Zoom)
        goPT.Y = CInt((gsPT.Y - Me.AutoScrollPosition.Y) / Zoom)
        Return goPT
    End Function
    ''' <summary>
    ''' Screen to image coordinates using Px and Py from the last paint. With Px 150 and zoom 0.5, X
    ''' 250 maps to 200.
    ''' </summary>
    Private Function gscTogoc(ByVal X As Integer, ByVal Y As Integer) As Point

        Dim goPT As New System.Drawing.Point

        goPT.X = CInt((X - Px) / Zoom)
        goPT.Y = CInt((Y - Py) / Zoom)

        Return goPT

    End Function
    ''' <summary>
    ''' Image to screen scaling only; Px and Py are not added, so the result is relative to the
    ''' image origin.
    ''' </summary>
    Private Function gocTogsc(ByVal goPT As Point) As Point

        Dim gscPT As New Point

        gscPT.X = CInt(goPT.X * Zoom)
        gscPT.Y = CInt(goPT.Y * Zoom)
        Return gscPT

    End Function
    Private Function gocTogsc(ByVal X As Integer, ByVal Y As Integer) As Point

        Dim gscPT As New Point

        gscPT.X = CInt(X * Zoom)
        gscPT.Y = CInt(Y * Zoom)

        Return gscPT

    End Function

    ''' <summary>
    ''' Only Nothing or a member of drawingObjects is accepted; any other value is ignored without
    ''' events. Setting the current value again raises nothing.
    ''' </summary>
    Private Property SelectedObject() As GraphicObject
        Get
            Return m_SelectedObject
        End Get
        Set(ByVal Value As GraphicObject)

            If Value IsNot m_SelectedObject Then

                If (m_drawingObjects.Contains(Value)) OrElse _
                   (Value Is Nothing) Then

                    m_SelectedObject = Value

                    RaiseEvent Annotations_SelectionChanged _
                               (Me, New SelectionChangedEventArgs _
                               (Value))
                    If Value Is Nothing Then

                        RaiseEvent Annotations_StatusUpdate(Me, _
                            New StatusUpdateEventArgs _
                            (StatusUpdateType.SelectionChanged, _
                             Value, "No Object Selected", Nothing, 0.0F))

                    Else

                        RaiseEvent Annotations_StatusUpdate(Me, _
                            New StatusUpdateEventArgs _
                            (StatusUpdateType.SelectionChanged, _
                             Value, "Selected Object Changed", _
                             Value.GetPosition, 0.0F))

                    End If

                    Me.Invalidate()

                End If

            End If

        End Set

    End Property
    ''' <summary>
    ''' The object is removed before the selection is cleared and before it is detached, so handlers
    ''' of the selection events no longer find it in the collection.
    ''' </summary>
    Private Sub DeleteSelectedObject()

        Dim SelectedObject As GraphicObject = Me.SelectedObject

        If Not (SelectedObject Is Nothing) AndAlso _
           m_drawingObjects.Contains(SelectedObject) Then

            m_drawingObjects.Remove(SelectedObject)

            Me.SelectedObject = Nothing
            SelectedObject.Container = Nothing
            Me.Invalidate()


        End If

    End Sub

    Private Sub DeleteAllObjects()

        m_drawingObjects.Clear()
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Returns degrees from -180 to 180. Screen Y grows downward, so positive angles turn
    ''' clockwise: from (0,0) to (10,10) is 45.
    ''' </summary>
    Private Function AngleToPoint(ByVal Origin As Point, _
                                ByVal Target As Point) As Single

        Dim rads As Double

        Target.X -= Origin.X
        Target.Y -= Origin.Y
        rads = Math.Atan2(Target.Y, Target.X)

        Return rads / (Math.PI / 180.0R)

    End Function

#End Region

#Region "ArrayList Managment"

    ''' <summary>
    ''' arrManagment holds one slot per page, or a single slot for single-page images. Nothing means
    ''' the page is unedited and is read from OriginalBitmap; otherwise the slot holds the edited
    ''' copy.
    ''' </summary>
    Private Sub CreateDataset()


        Dim intIndex As Integer

        arrManagment.Clear()


        If (N_Pages = 0) Then

            arrManagment.Add(Nothing)
            Exit Sub
        End If
        For intIndex = 0 To N_Pages - 1

            arrManagment.Add(Nothing)

        Next

    End Sub
    Private Sub UpdateTable(ByVal Page As Integer, ByVal Imagem As Bitmap)


        ' A clone is stored so that later edits to DisplayedBitmap do not change the cached page.
        arrManagment(Page) = Imagem.Clone()

    End Sub
    ''' <summary>
    ''' Returns -1 for an unedited page, otherwise the page index.
    ''' </summary>
    Private Function VerifyImage(ByVal Page As Integer) As Integer


        If (arrManagment(Page) Is Nothing) Then

            Return -1
        End If

        Return Page

    End Function
    Private Function GetUpdatedImage(ByVal Page As Integer) As Bitmap
        ' Returns a clone so the caller can dispose it without affecting the cache.
        Return CType(arrManagment(Page).clone, Bitmap)


    End Function

#End Region

#Region "Save Functions"
    Public Enum OutputFormat
        BMP
        TIF
        JPG
        GIF
        PNG
    End Enum
    Public Enum CompressionEnum
        None
        CCITT3
        CCITT4
        LZW
        RLE
        JPG
    End Enum
    ''' <summary>
    ''' JPGQuality must be 1 to 100, and an empty name or no image returns without saving.
    ''' SaveSelectedPage writes only the displayed page and does not reload. A full save reloads
    ''' from the new file, which clears annotations and the page cache.
    ''' </summary>
    Public Sub SaveImageAs(ByVal Filename As String, ByVal ImageFormat As OutputFormat, ByVal ImageCompression As CompressionEnum, Optional ByVal SaveSelectedPage As Boolean = False, Optional ByVal JPGQuality As Integer = 100)
        HasSelection = False
        IsCropping = False

        CloseGlass()
        If DisplayedBitmap Is Nothing Then Exit Sub

        If Filename = "" Then Exit Sub
        If JPGQuality < 1 Or JPGQuality > 100 Then Exit Sub

        ' Demo mode saves only a labelled 24bpp copy of the displayed page.
        If v_init Then

            MsgBox("This function is limited in demo mode!" + vbCrLf + "Only the first page will be saved with a label." + vbCrLf + "For more information go to:" + vbCrLf + "www.cyrania.com", MsgBoxStyle.Information, "ImgEdit")
            Dim g As Graphics
            Dim Bmp2 As Bitmap
            Dim sBrush As SolidBrush
            sBrush = New SolidBrush(Color.Black)
            Bmp2 = Transform_24bpp(DisplayedBitmap)
            g = Graphics.FromImage(Bmp2)
            g.DrawString("ImgEdit - Demo" + vbCrLf + "www.cyrania.com", New Font("Arial", 14, FontStyle.Bold), sBrush, 10, 10)
            g.Dispose()
            Manager.SaveImageFile(Filename, Bmp2, ImageFormat, ImageCompression, JPGQuality)
            Exit Sub
        End If

        If Not (IsMultipage) Then
            ' For single-page images the edited displayed bitmap becomes the one saved.
            OriginalBitmap = DisplayedBitmap
        End If

        If (SaveSelectedPage = True) Then

            Manager.SaveImageFile(Filename, DisplayedBitmap, ImageFormat, ImageCompression, JPGQuality)


        Else

            Manager.SaveImageFile(Filename, OriginalBitmap, ImageFormat, ImageCompression, JPGQuality)
            ImageFileName = Filename
            Display()

            Me.Invalidate()
            RaiseEvent ImageModified(SelectedPage)

        End If
    End Sub


#End Region

#Region "Selection Event Args"
    Friend Class SelectionEventArgs
        Inherits System.EventArgs

        Private location As Point
        Private size As Size

        ''' <summary>
        ''' This constructor leaves the size empty; it is used for pointer positions.
        ''' </summary>
        Friend Sub New(ByVal location As Point)
            Me.location = location
        End Sub

        Friend Sub New(ByVal location As Point, ByVal size As Size)
            Me.location = location
            Me.size = size
        End Sub

        Friend ReadOnly Property _Location() As Point
            Get
                Return location
            End Get
        End Property

        Friend ReadOnly Property _Size() As Size
            Get
                Return size
            End Get
        End Property
    End Class
#End Region

#Region "Deskew"
    ''' <summary>
    ''' Rotates about the top-left corner (0,0), not the center, and keeps the source width and
    ''' height. Areas the rotated image no longer covers stay white, and content rotated past the
    ''' edges is cut off. The white fill is drawn before RotateTransform so that it covers the whole
    ''' unrotated canvas.
    ''' </summary>
    Private Shared Function RotateImage(ByVal bmp As Bitmap, ByVal angle As Double) As Bitmap
        Dim rotatedImage As New Bitmap(bmp.Width, bmp.Height, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
        rotatedImage.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(rotatedImage)
        Try
            g.FillRectangle(Brushes.White, 0, 0, bmp.Width, bmp.Height)
            g.RotateTransform(CSng(angle))

            ' Draw the image on the new bitmap
            g.DrawImage(bmp, 0, 0)
        Finally
            ' Dispose graphic object
            g.Dispose()
        End Try
        Return rotatedImage
    End Function
    ''' <summary>
    ''' Estimates page skew with a Hough line vote over a bitmap. GetPixel is used for every test,
    ''' so the bitmap passed in should be small; DeskewImage hands it a 20% copy.
    ''' </summary>
    Friend Class Deskew
        Public Class HoughLine
            Public Count As Integer
            Public Index As Integer
            Public Alpha As Double
            Public d As Double
        End Class

        Private cBmp As Bitmap
        ''' <summary>
        ''' The angle sweep starts at -20 degrees and advances 0.2 degrees per step for 200 steps.
        ''' Angle index 0 is -20.0 and index 199 is 19.8, so skews outside that range cannot be
        ''' found.
        ''' </summary>
        Private cAlphaStart As Double = -20.0R
        Private cAlphaStep As Double = 0.2R
        Private cSteps As Integer = 200
        Private cSinA() As Double
        Private cCosA() As Double
        Private cDMin As Double
        Private cDStep As Double = 1.0R
        Private cDCount As Integer
        Private cHMatrix() As Integer

        ''' <summary>
        ''' Runs the whole vote, then returns the mean angle of the 20 strongest accumulator cells.
        ''' If their angles sum to -30, the result is -1.5 degrees.
        ''' </summary>
        Public Function GetSkewAngle() As Double
            Dim I As Integer
            Dim Hl() As HoughLine
            Dim A As Double
            Calc()
            Hl = GetTop(20)
            I = 0
            Do
                A += Hl(I).Alpha
                I += 1
            Loop While I <= 19
            GetSkewAngle = A / I
        End Function

        ''' <summary>
        ''' Keeps the Count strongest cells in descending order. A cell that beats the last slot
        ''' overwrites it and is then swapped upward until the order holds. The comparison is
        ''' strictly greater, so among equal counts the lowest index stays ahead. Dim Hl(Count)
        ''' allocates Count + 1 slots, but only the first Count are filled and read.
        ''' </summary>
        Private Function GetTop(ByVal Count As Integer) As HoughLine()
            Dim I As Integer
            Dim J As Integer
            Dim Hl(Count) As HoughLine
            Dim T As HoughLine
            I = 0
            Do
                Hl(I) = New HoughLine
                I += 1
            Loop While I <= Count - 1
            I = 0
            Do
                If cHMatrix(I) > Hl(Count - 1).Count Then
                    Hl(Count - 1).Count = cHMatrix(I)
                    Hl(Count - 1).Index = I
                    J = Count - 1
                    Do While J > 0 AndAlso Hl(J).Count > Hl(J - 1).Count
                        T = Hl(J)
                        Hl(J) = Hl(J - 1)
                        Hl(J - 1) = T
                        J -= 1
                    Loop
                End If
                I += 1
            Loop While I <= cHMatrix.Length - 1
            I = 0
            Do
                ' Each accumulator index packs two values as distanceRow * cSteps + angleIndex.
                ' Integer division gives the row and the remainder gives the angle. With cSteps
                ' 200, index 1205 is row 6 and angle index 5, so alpha is -20 + 5 * 0.2 = -19.0
                ' degrees and d is 6 + cDMin.
                J = Hl(I).Index \ cSteps
                Hl(I).Alpha = GetAlpha(Hl(I).Index - J * cSteps)
                Hl(I).d = J + cDMin
                I += 1
            Loop While I <= Count - 1
            GetTop = Hl
        End Function

        Public Sub New(ByVal bmp As Bitmap)
            cBmp = bmp
        End Sub

        ''' <summary>
        ''' Votes only from the middle half of the rows, Height/4 through 3*Height/4, and skips the
        ''' first and last column. A pixel votes only if it is dark and the pixel below it is not,
        ''' so only the lower edges of dark runs such as text baselines count.
        ''' </summary>
        Private Sub Calc()
            Dim X As Integer
            Dim Y As Integer

            Init()
            Dim y1 As Int32 = CInt(cBmp.Height / 4)
            Dim y2 As Int32 = CInt((cBmp.Height * 3) / 4)
            Y = y1
            Do
                X = 1
                Do While X <= cBmp.Width - 2
                    If IsBlack(X, Y) AndAlso Not IsBlack(X, Y + 1) Then
                        Calc(X, Y)
                    End If
                    X += 1
                Loop
                Y += 1
            Loop While Y <= y2
        End Sub

        ''' <summary>
        ''' Casts one vote per candidate angle for the line through (x, y): D = y * cos(a) - x *
        ''' sin(a). The cell is row CalcDIndex(D) and column angle index, stored flat as row *
        ''' cSteps + angle.
        ''' </summary>
        Private Sub Calc(ByVal x As Integer, ByVal y As Integer)
            Dim D As Double
            Dim I1 As Integer
            Dim J1 As Integer
            Dim I As Integer
            I = 0
            Do
                D = y * cCosA(I) - x * cSinA(I)
                I1 = CalcDIndex(D)
                J1 = I1 * cSteps + I
                ' A vote whose flat index falls outside cHMatrix is silently dropped instead of
                ' stopping the scan.
                Try
                    cHMatrix(J1) += 1
                Catch ex As Exception
                End Try
                I += 1
            Loop While I <= cSteps - 1
        End Sub

        ''' <summary>
        ''' Shifts D by cDMin so that distances from -Width upward land on row 0 and above.
        ''' Convert.ToInt32 rounds half to even, so 2.5 goes to row 2 and 3.5 goes to row 4.
        ''' </summary>
        Private Function CalcDIndex(ByVal D As Double) As Double
            CalcDIndex = Convert.ToInt32(D - cDMin)
        End Function

        ''' <summary>
        ''' Luminance uses the 0.299 / 0.587 / 0.114 weights on a 0-255 scale, and anything under
        ''' 140 counts as black. Gray (128,128,128) gives 128 and is black; (150,150,150) gives 150
        ''' and is not.
        ''' </summary>
        Private Function IsBlack(ByVal x As Integer, ByVal y As Integer) As Boolean
            Dim C As Color
            Dim S As Double
            C = cBmp.GetPixel(x, y)
            S = C.R * 0.299 + C.G * 0.587 + C.B * 0.114
            IsBlack = S < 140.0
        End Function

        ''' <summary>
        ''' Precomputes sin and cos for every candidate angle so that Calc does no trigonometry per
        ''' pixel. The accumulator has cDCount rows of cSteps cells. For a 200 x 300 sample with a
        ''' step of 1.0, that is 2 * 500 = 1000 rows, and ReDim's inclusive upper bound gives 1000 *
        ''' 200 + 1 cells.
        ''' </summary>
        Private Sub Init()
            Dim A As Double
            Dim I As Integer
            ReDim cSinA(cSteps - 1)
            ReDim cCosA(cSteps - 1)
            I = 0
            Do
                A = GetAlpha(I) * Math.PI / 180.0
                cSinA(I) = Math.Sin(A)
                cCosA(I) = Math.Cos(A)
                I += 1
            Loop While I <= cSteps - 1
            ' Distances can be negative, down to about -Width. Offsetting by -Width keeps their
            ' row indexes non-negative.
            cDMin = -cBmp.Width
            cDCount = CInt(2 * (cBmp.Width + cBmp.Height) / cDStep)
            ReDim cHMatrix(cDCount * cSteps)
        End Sub

        ''' <summary>
        ''' Maps an angle index to degrees, for example index 100 to 0.0 and index 150 to 10.0.
        ''' </summary>
        Public Function GetAlpha(ByVal Index As Integer) As Double
            GetAlpha = cAlphaStart + Index * cAlphaStep
        End Function

    End Class


#End Region

#Region "Constructor / Destructors"

    Private _License As System.ComponentModel.License

    Friend Class ImgEditLicense
        Inherits LicenseProvider
        ''' <summary>
        ''' At run time the key comes from the saved licence keys of the context. At design time it
        ''' is read from HKLM, and any registry failure becomes a LicenseException. An empty key
        ''' throws only when allowExceptions is False; otherwise it still goes through IsKeyValid.
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As System.ComponentModel.LicenseContext, ByVal type As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
            Dim sSoftwareKey As String = String.Empty
            If context.UsageMode = LicenseUsageMode.Runtime Then
                sSoftwareKey = context.GetSavedLicenseKey(type, Nothing)
            Else
                Try
                    Dim RK As Microsoft.Win32.RegistryKey
                    Dim MyReg As Microsoft.Win32.RegistryKey
                    MyReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", False)
                    RK = MyReg.OpenSubKey("Pixel Component\ImgEdit")
                    If (RK IsNot Nothing) Then
                        sSoftwareKey = CStr(RK.GetValue("Key", ""))
                        ' Saving the key into the design-time context is what allows
                        ' GetSavedLicenseKey in the run-time branch to return it later.
                        context.SetSavedLicenseKey(type, sSoftwareKey)
                    End If
                    RK.Close()
                    MyReg.Close()
                Catch ex As Exception
                    Throw New LicenseException(type)
                End Try
            End If

            If (sSoftwareKey.Length < 1) And (allowExceptions = False) Then
                Throw New LicenseException(type)
            End If


            If Me.IsKeyValid(sSoftwareKey, context.UsageMode) Then
                Return New EditLicense(sSoftwareKey)
            Else
                Throw New LicenseException(type)
            End If
        End Function
        ''' <summary>
        ''' The key is Base64 text holding TripleDES ciphertext of a UTF-8 string. The 3DES key
        ''' comes from sPass through PasswordDeriveBytes.CryptDeriveKey, and the IV is all zero. At
        ''' design time the plaintext must equal the demo marker or contain the volume serial number
        ''' of the startup drive. At run time only the demo marker or the IMG prefix with the EDIT
        ''' suffix is checked.
        ''' </summary>
        Protected Function IsKeyValid(ByVal sCheckKey As String, ByVal LicenseType As LicenseUsageMode) As Boolean
            ' The first two characters of the startup path form the drive name used as DeviceID in
            ' the WMI Win32_LogicalDisk query, for example "C:".
            Dim sSerial As String = Mid(Application.StartupPath, 1, 2)

            Dim sPass As String = "LICENSE_PASSWORD_PLACEHOLDER"
            Dim sSerialCode As String = ""

            ' The volume serial is read only at design time, so at run time sSerialCode stays
            ' empty and no WMI query is made.
            If LicenseType = LicenseUsageMode.Designtime Then

                Dim objDisk As New _
                System.Management.ManagementObject("win32_logicaldisk.deviceid=""" & sSerial & """")
                objDisk.Get()
                sSerialCode = CStr(objDisk.Properties("VolumeSerialNumber").Value)

            End If
            Dim TDes As New Security.Cryptography.TripleDESCryptoServiceProvider
            ' A TripleDES block is 8 bytes, so the IV is 8 zero bytes.
            TDes.IV = New Byte(7) {}
            Dim key As New Security.Cryptography.PasswordDeriveBytes(sPass, New Byte() {})
            TDes.Key = key.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})

            'Decrypt the information in the byte array.
            Dim encrypted() As Byte = System.Convert.FromBase64String(sCheckKey)
            Dim memory As New System.IO.MemoryStream(sCheckKey.Length)
            Dim stream As New Security.Cryptography.CryptoStream(memory, _
            TDes.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Write)
            stream.Write(encrypted, 0, encrypted.Length)
            ' FlushFinalBlock finishes decryption and strips the padding, so memory.Length
            ' afterwards is the plaintext length.
            stream.FlushFinalBlock()

            Dim decrypted((memory.Length) - 1) As Byte
            ' Writing left the position at the end, so it is rewound before the plaintext is read
            ' back.
            memory.Position = 0
            memory.Read(decrypted, 0, CInt(memory.Length))

            'Close the stream.
            stream.Close()

            Dim result As String = ""
            result = System.Text.Encoding.UTF8.GetString(decrypted)

            If LicenseType = LicenseUsageMode.Designtime Then
                If result = "IMGDEMOCOMPONENTEDIT" Then

                    ' RegCode is built only while it still holds the "Error" sentinel. It is the
                    ' ASCII code of each serial character joined by "-", so serial "1A2B" becomes
                    ' "49-65-50-66".
                    If clsImgManager.RegCode = "Error" Then
                        Dim incnt As Integer = 0
                        Dim outstr As String = ""
                        For incnt = 1 To sSerialCode.Length
                            If incnt = sSerialCode.Length Then
                                outstr = outstr + CStr(Asc(Mid(sSerialCode, incnt, 1)))
                            Else
                                outstr = outstr + CStr(Asc(Mid(sSerialCode, incnt, 1))) + "-"
                            End If
                        Next
                        clsImgManager.RegCode = outstr
                    End If
                    ' v_init is Shared. Setting it switches every instance in the process into
                    ' demo mode: a painted watermark, message boxes, and limited paging, print,
                    ' save and export.
                    v_init = True


                    ' The registration dialog is modal and appears during the licence check only
                    ' while RegVisible is False.
                    If clsImgManager.RegVisible = False Then

                        Dim RegUI As New frmRegistration

                        RegUI.ShowDialog()
                    End If

                    Return True
                ElseIf result = "IMG" & sSerialCode & "EDIT" Then

                    Return True

                Else
                    Return False
                End If
            Else
                If result = "IMGDEMOCOMPONENTEDIT" Then
                    v_init = True
                    Return True

                ElseIf Mid(result, 1, 3) = "IMG" And Microsoft.VisualBasic.Right(result, 4) = "EDIT" Then
                    Return True

                Else
                    Return False
                End If

            End If
        End Function

    End Class
    ''' <summary>
    ''' Carries the validated key string. Dispose is empty because this object owns no resources.
    ''' </summary>
    Friend Class EditLicense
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
        End Sub
    End Class

#End Region

End Class
