''' <summary>
''' Asks for a note's text, font and colour. ShowDialog returns OK only when OK is pressed; the font
''' starts as the form's font and the colour as black.
''' </summary>
Public Class frmAddNote
    Inherits Form

    ''' <summary>
    ''' With Multiline on and AcceptsReturn left False, Enter in this box presses the AcceptButton
    ''' (OK) instead of starting a new line.
    ''' </summary>
    Friend WithEvents txtNote As New TextBox
    Friend WithEvents btnFont As New Button
    Friend WithEvents btnColor As New Button
    Friend WithEvents btnOK As New Button
    Friend WithEvents btnCancel As New Button

    Private m_Font As Font
    Private m_Color As Color = Color.Black

    Public Sub New()
        Text = "Add Note"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(320, 170)
        txtNote.Name = "txtNote"
        txtNote.Multiline = True
        txtNote.SetBounds(12, 12, 296, 110)
        btnFont.Name = "btnFont"
        btnFont.Text = "Font..."
        btnFont.SetBounds(12, 135, 60, 25)
        btnColor.Name = "btnColor"
        btnColor.Text = "Colour..."
        btnColor.SetBounds(78, 135, 60, 25)
        btnOK.Name = "btnOK"
        btnOK.Text = "OK"
        ' Because these buttons carry a DialogResult, a click closes the modal dialog with that
        ' result and needs no Click handler; AcceptButton and CancelButton also bind Enter and Esc
        ' to them.
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(152, 135, 75, 25)
        btnCancel.Name = "btnCancel"
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(233, 135, 75, 25)
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {txtNote, btnFont, btnColor, btnOK, btnCancel})
        m_Font = Font
    End Sub

    Public ReadOnly Property Note() As String
        Get
            ' Returned as typed, including line breaks, and possibly empty; the caller reads it
            ' after ShowDialog.
            Return txtNote.Text
        End Get
    End Property

    Public ReadOnly Property Selected_Font() As Font
        Get
            Return m_Font
        End Get
    End Property

    Public ReadOnly Property Selected_Color() As Color
        Get
            Return m_Color
        End Get
    End Property

    Private Sub btnFont_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFont.Click
        Using dlg As New FontDialog
            ' Seeding the dialog opens it on the current choice; on Cancel m_Font keeps its
            ' previous value.
            dlg.Font = m_Font
            If dlg.ShowDialog(Me) = DialogResult.OK Then m_Font = dlg.Font
        End Using
    End Sub

    Private Sub btnColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnColor.Click
        Using dlg As New ColorDialog
            ' Same pattern as the font: the dialog starts on the current colour, and only OK
            ' replaces it.
            dlg.Color = m_Color
            If dlg.ShowDialog(Me) = DialogResult.OK Then m_Color = dlg.Color
        End Using
    End Sub
End Class
