Partial Class ImgEdit
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        _License = LicenseManager.Validate(GetType(ImgEdit), Me)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not (_License Is Nothing) Then
                _License.Dispose()
                _License = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Manager = New clsImgManager
        m_drawingObjects = New GraphicObjectCollection
        AddHandler Me.Load, AddressOf ctrlImgEdit_Load
        AddHandler Me.MouseDown, AddressOf ctrlImgEdit_MouseDown
        AddHandler Me.MouseMove, AddressOf ctrlImgEdit_MouseMove
        AddHandler Me.MouseUp, AddressOf ctrlImgEdit_MouseUp
        AddHandler Me.KeyDown, AddressOf ImgEdit_KeyDown
    End Sub

End Class
