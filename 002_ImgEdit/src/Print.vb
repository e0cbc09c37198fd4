Imports System.Drawing.Printing
Imports Manager
Imports Manager.clsImgManager
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Friend Class Print
	Dim ppdialog As PrintPreviewDialog
	Dim Document As PrintDocument
	Dim PrintDialog As System.Windows.Forms.PrintDialog
	
	Dim PreviewImage As Boolean = False
	Dim Displayed_Image As Boolean = False
	Dim ActivePage As Integer = 1
	Dim PageCount As Integer = 0
	Dim Img As System.Drawing.Image
	Dim NPages As Integer = 0
	Dim Manager As New clsImgManager
	Dim PrintPage As Boolean = False
	
	Sub PrintImage(ByVal N_Pages As Integer, Optional ByVal Displayed As Boolean = False)
		Try
			' Whether to print optimized image. If false, Original will be printed
			Displayed_Image = Displayed
			' how many pages will be printed
			NPages = N_Pages
			DoPrint()
		Catch ex As Exception
			Throw
		End Try
	End Sub
	Private Sub DoPrint()
		Try
			Document = New PrintDocument
			PrintDialog = New System.Windows.Forms.PrintDialog
			PrintDialog.Document = Document
			AddHandler Document.PrintPage, AddressOf Document_PrintPage
			
			If PreviewImage = False Then
				' this line prints the image 
				Dim result As DialogResult = PrintDialog.ShowDialog
				If result = System.Windows.Forms.DialogResult.OK Then
					PageCount = 0
					Document.Print()
				End If
			End If
		Catch ex As Exception
			Throw
		End Try
	End Sub
	
	Private Sub Document_PrintPage(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
		Try
			Insert(e)
			' Insert decides whether another sheet follows; PrintDocument keeps raising PrintPage
			' while HasMorePages is True.
			If PrintPage = True Then
				e.HasMorePages = True
			Else
				e.HasMorePages = False
			End If
		Catch ex As Exception
			
		End Try
	End Sub
	Private Sub Insert(ByVal e As PrintPageEventArgs)
		Try
			If NPages > 0 Then
				' An empty slot means that page was never edited, so the original page is
				' printed.
				If arrManagment(PageCount) Is Nothing Then
					Img = Manager.GetSpecificPage(OriginalBitmap, PageCount)
				Else
					Img = arrManagment(PageCount).clone
				End If
			Else
				Img = CType(DisplayedBitmap.Clone, System.Drawing.Image)
			End If
			
			e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
			e.Graphics.DrawImage(Img, 0, 0)
			Img.Dispose()
			PageCount = PageCount + 1
			' With NPages of 3, pages 0, 1 and 2 print; after the third PageCount is 3 and
			' printing stops. With NPages of 0 one page prints.
			If PageCount < NPages Then
				PrintPage = True
			Else
				PrintPage = False
			End If
			
		Catch ex As Exception
			' A page that cannot be drawn ends the job.
			PrintPage = False
		End Try
	End Sub
	
End Class
