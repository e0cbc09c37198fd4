Public Class FreeImage
End Class
