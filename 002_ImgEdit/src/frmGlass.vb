''' <summary>
''' The magnifier that ImgEdit hosts as a child and paints through pic. Turning the mouse wheel
''' over pic changes Zoom by 0.5 a notch, never below 1, and raises ZoomChanged.
''' </summary>
Public Class frmGlass
    Inherits Form

    Friend WithEvents pic As New PictureBox
    Public Zoom As Double = 1

    Public Event ZoomChanged(ByVal zoom As Double)

    Public Sub New()
        Text = "Glass"
        ClientSize = New Size(200, 200)
        pic.Name = "pic"
        pic.Dock = DockStyle.Fill
        Controls.Add(pic)
    End Sub

    Private Sub pic_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pic.MouseWheel
        Dim z As Double = Zoom + Math.Sign(e.Delta) * 0.5
        If z < 1 Then Exit Sub
        Zoom = z
        RaiseEvent ZoomChanged(Zoom)
    End Sub
End Class
