Namespace Global.Annotations
    ''' <summary>
    ''' An annotation drawn over the image. X, Y, Width and Height are image pixels; the object is
    ''' drawn scaled by the zoom and turned by Rotation degrees (clockwise) about its position.
    ''' </summary>
    Public MustInherit Class GraphicObject
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Rotation As Single
        Public Property AutoSize As Boolean
        ''' <summary>
        ''' The collection that holds the object: set by its Add, cleared by its Remove.
        ''' </summary>
        Public Property Container As GraphicObjectCollection

        Public Function GetPosition() As Point
            Return New Point(X, Y)
        End Function

        Public Sub SetPosition(ByVal pt As Point)
            X = pt.X
            Y = pt.Y
        End Sub

        ''' <summary>
        ''' The object's rectangle in its own unrotated coordinates, with the position at (0,0). A
        ''' negative Width or Height (a line drawn up or left) is turned into a positive size.
        ''' </summary>
        Friend Function Bounds() As RectangleF
            Return New RectangleF(Math.Min(0, Width), Math.Min(0, Height), Math.Abs(Width), Math.Abs(Height))
        End Function

        ''' <summary>
        ''' Moves g to the object's zoomed position, turns it by Rotation, scales it by zoom and
        ''' lets the object draw itself there in image pixels.
        ''' </summary>
        Friend Sub Draw(ByVal g As Graphics, ByVal zoom As Single)
            Dim state As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(X * zoom, Y * zoom)
            g.RotateTransform(Rotation)
            g.ScaleTransform(zoom, zoom)
            DrawContent(g)
            g.Restore(state)
        End Sub

        ''' <summary>
        ''' Draws the object with its position at (0,0), in image pixels.
        ''' </summary>
        Protected MustOverride Sub DrawContent(ByVal g As Graphics)
    End Class

    ''' <summary>
    ''' The annotations of the displayed image, drawn in the order they were added.
    ''' </summary>
    Public Class GraphicObjectCollection
        Private m_Objects As New List(Of GraphicObject)

        Public Property HorizontalResolution As Single
        Public Property VerticalResolution As Single

        Public Sub Add(ByVal obj As GraphicObject)
            m_Objects.Add(obj)
            obj.Container = Me
        End Sub

        Public Sub Remove(ByVal obj As GraphicObject)
            m_Objects.Remove(obj)
            obj.Container = Nothing
        End Sub

        Public Function Contains(ByVal obj As GraphicObject) As Boolean
            Return m_Objects.Contains(obj)
        End Function

        Public Sub Clear()
            For Each obj As GraphicObject In m_Objects
                obj.Container = Nothing
            Next
            m_Objects.Clear()
        End Sub

        Public Sub DrawObjects(ByVal g As Graphics, ByVal zoom As Single)
            For Each obj As GraphicObject In m_Objects
                obj.Draw(g, zoom)
            Next
        End Sub

        ''' <summary>
        ''' Draws a dashed red frame two screen pixels outside the object's rotated rectangle.
        ''' Nothing draws nothing.
        ''' </summary>
        Public Sub DrawSelectedObject(ByVal g As Graphics, ByVal obj As GraphicObject, ByVal zoom As Single)
            If obj Is Nothing Then Exit Sub
            Dim r As RectangleF = obj.Bounds()
            Dim state As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(obj.X * zoom, obj.Y * zoom)
            g.RotateTransform(obj.Rotation)
            Using p As New Pen(Color.Red)
                p.DashStyle = Drawing2D.DashStyle.Dash
                g.DrawRectangle(p, r.X * zoom - 2, r.Y * zoom - 2, r.Width * zoom + 4, r.Height * zoom + 4)
            End Using
            g.Restore(state)
        End Sub

        ''' <summary>
        ''' The last added object whose rotated rectangle holds pt (image pixels), or Nothing.
        ''' </summary>
        Public Function FindObjectAtPoint(ByVal pt As Point) As GraphicObject
            For i As Integer = m_Objects.Count - 1 To 0 Step -1
                Dim obj As GraphicObject = m_Objects(i)
                ' The point is taken into the object's own coordinates: moved by -position, then
                ' turned by -Rotation.
                Dim m As New Drawing2D.Matrix
                m.Rotate(-obj.Rotation)
                m.Translate(-obj.X, -obj.Y)
                Dim pts() As PointF = {New PointF(pt.X, pt.Y)}
                m.TransformPoints(pts)
                m.Dispose()
                Dim r As RectangleF = obj.Bounds()
                If pts(0).X >= r.Left AndAlso pts(0).X <= r.Right AndAlso _
                   pts(0).Y >= r.Top AndAlso pts(0).Y <= r.Bottom Then Return obj
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A note. It starts with AutoSize on and its size measured from the text, and then draws the
    ''' text from its position; with AutoSize off it draws the text wrapped in Width x Height.
    ''' </summary>
    Public Class TextGraphic
        Inherits GraphicObject

        Private m_Text As String
        Private m_Font As Font
        Private m_Color As Color

        Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal font As Font, ByVal color As Color)
            Me.X = x
            Me.Y = y
            m_Text = text
            m_Font = font
            m_Color = color
            AutoSize = True
            Using b As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(b)
                Dim sz As SizeF = g.MeasureString(text, font)
                Width = CInt(Math.Ceiling(sz.Width))
                Height = CInt(Math.Ceiling(sz.Height))
            End Using
        End Sub

        Protected Overrides Sub DrawContent(ByVal g As Graphics)
            Using br As New SolidBrush(m_Color)
                If AutoSize Then
                    g.DrawString(m_Text, m_Font, br, 0, 0)
                Else
                    g.DrawString(m_Text, m_Font, br, New RectangleF(0, 0, Width, Height))
                End If
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A rectangle or an ellipse in Width x Height, filled or drawn with a one-pixel pen, or a
    ''' line from (X,Y) to (X+Width, Y+Height). A translucent colour gives a translucent fill.
    ''' </summary>
    Public Class ShapeGraphic
        Inherits GraphicObject

        Public Enum ShapeType
            Rectangle
            Ellipse
            Line
        End Enum

        Private m_Shape As ShapeType
        Private m_Color As Color
        Private m_Filled As Boolean

        Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal shape As ShapeType, ByVal color As Color, ByVal filled As Boolean)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
            m_Shape = shape
            m_Color = color
            m_Filled = filled
        End Sub

        Protected Overrides Sub DrawContent(ByVal g As Graphics)
            Using p As New Pen(m_Color), br As New SolidBrush(m_Color)
                Select Case m_Shape
                    Case ShapeType.Rectangle
                        If m_Filled Then g.FillRectangle(br, 0, 0, Width, Height) Else g.DrawRectangle(p, 0, 0, Width, Height)
                    Case ShapeType.Ellipse
                        If m_Filled Then g.FillEllipse(br, 0, 0, Width, Height) Else g.DrawEllipse(p, 0, 0, Width, Height)
                    Case ShapeType.Line
                        g.DrawLine(p, 0, 0, Width, Height)
                End Select
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' An image stretched to Width x Height.
    ''' </summary>
    Public Class ImageGraphic
        Inherits GraphicObject

        Private m_Image As Image

        Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal image As Image)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
            m_Image = image
        End Sub

        Protected Overrides Sub DrawContent(ByVal g As Graphics)
            g.DrawImage(m_Image, New Rectangle(0, 0, Width, Height))
        End Sub
    End Class

    Public Class StatusUpdateEventArgs
        Inherits EventArgs

        Public ReadOnly Property Type As Global.ImgEdit.StatusUpdateType
        Public ReadOnly Property GraphicObject As GraphicObject
        Public ReadOnly Property Message As String
        Public ReadOnly Property Point As Point
        Public ReadOnly Property Rotation As Single

        Public Sub New(ByVal type As Global.ImgEdit.StatusUpdateType, ByVal obj As GraphicObject, ByVal message As String, ByVal point As Point, ByVal rotation As Single)
            Me.Type = type
            GraphicObject = obj
            Me.Message = message
            Me.Point = point
            Me.Rotation = rotation
        End Sub
    End Class

    Public Class SelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property GraphicObject As GraphicObject

        Public Sub New(ByVal obj As GraphicObject)
            GraphicObject = obj
        End Sub
    End Class
End Namespace
