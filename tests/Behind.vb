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
End Module
