' Shows the image file named on the command line in an ImgEdit on a form.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim Viewer As ImgEdit.ImgEdit
        Try
            Viewer = New ImgEdit.ImgEdit()
        Catch ex As Exception
            Console.Error.WriteLine("ImgEdit refused to start (no licence key): " & ex.Message)
            Return 1
        End Try
        Dim Window As New Form
        Window.Text = args(0)
        Window.ClientSize = New Drawing.Size(800, 600)
        Viewer.Dock = DockStyle.Fill
        Window.Controls.Add(Viewer)
        Viewer.FileName = args(0)
        Viewer.View = True
        Application.Run(Window)
        Return 0
    End Function
End Module
