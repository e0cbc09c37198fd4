Imports System.Reflection
Imports System.Runtime.Serialization
Imports ImgBarcodes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' No licence key exists, so the tests begin behind the licence checks: each object is made
''' without its constructor, then given what the constructor sets besides the licence.
''' </summary>
Module Behind
    Function Reader() As BarcodeReader
        Dim r As BarcodeReader = CType(FormatterServices.GetUninitializedObject(GetType(BarcodeReader)), BarcodeReader)
        GetType(BarcodeReader).GetField("NumberTypes", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(r, 8)
        r.BarcodeType = BarcodeReader.Barcode_Type.Auto
        Return r
    End Function

    ''' <summary>
    ''' An ImgEdit behind its licence check, hosted on a shown 400 x 300 form; dispose the form with
    ''' FindForm().Dispose().
    ''' </summary>
    Function Editor() As ImgEdit.ImgEdit
        Dim c As ImgEdit.ImgEdit = CType(FormatterServices.GetUninitializedObject(GetType(ImgEdit.ImgEdit)), ImgEdit.ImgEdit)
        GetType(UserControl).GetConstructor(Type.EmptyTypes).Invoke(c, Nothing)
        GetType(ImgEdit.ImgEdit).GetMethod("InitializeComponent", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, Nothing)
        ' The image state is Shared: each control starts with none.
        Manager.clsImgManager.OriginalBitmap = Nothing
        Manager.clsImgManager.DisplayedBitmap = Nothing
        Dim f As New Form
        f.ClientSize = New Size(400, 300)
        c.Dock = DockStyle.Fill
        f.Controls.Add(c)
        f.Show()
        Application.DoEvents()
        Return c
    End Function

    ''' <summary>
    ''' Raises a mouse event on the control as a user's pointer would: kind is "Down", "Move" or
    ''' "Up", at control coordinates (x, y).
    ''' </summary>
    Sub Mouse(ByVal c As Control, ByVal kind As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod("OnMouse" & kind, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {New MouseEventArgs(button, 1, x, y, 0)})
        Application.DoEvents()
    End Sub

    ' A drag with the button from (x1, y1) to (x2, y2), counted from the image's corner as the
    ' last paint placed it (Px, Py).
    Sub Drag(ByVal ed As ImgEdit.ImgEdit, ByVal button As MouseButtons, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Dim px As Integer = CInt(GetType(ImgEdit.ImgEdit).GetField("Px", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ed))
        Dim py As Integer = CInt(GetType(ImgEdit.ImgEdit).GetField("Py", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ed))
        Mouse(ed, "Down", button, px + x1, py + y1)
        Mouse(ed, "Move", button, px + x2, py + y2)
        Mouse(ed, "Up", button, px + x2, py + y2)
    End Sub
End Module
