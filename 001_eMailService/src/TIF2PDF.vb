Imports System.IO

Friend Module TIF2PDF
    ''' <summary>
    ''' Turns every page of a multi-page TIF into one A4 PDF page in the same folder, deletes the
    ''' TIF and returns the PDF path; when that fails, returns the TIF's path.
    ''' </summary>
    Function ConvertToPDF(ByVal TIFfile As String) As Object
        Dim fullPath As String = System.IO.Path.GetDirectoryName(TIFfile)
        Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(TIFfile)
        Dim counter As Integer = 0
        Dim pdfStream As FileStream = Nothing
        Dim mybmp As System.Drawing.Bitmap = Nothing
        Try
            SharedSubs.WriteToLogFile("Before converting TIF to PDF check if file exists")
            ' Finds a free PDF name by appending _1, _2 and so on. For scan.tif, with scan.pdf and
            ' scan_1.pdf already present, counter ends at 2 and the output is scan_2.pdf.
            While My.Computer.FileSystem.FileExists(fullPath + "\" + filename + ".pdf")
                counter += 1
                filename = System.IO.Path.GetFileNameWithoutExtension(TIFfile) + "_" + counter.ToString
            End While
            If counter > 0 Then
                ' The TIF is renamed with the same suffix, so in that example it becomes
                ' scan_2.tif. TIFfile is pointed at the new name before the bitmap opens it.
                My.Computer.FileSystem.RenameFile(System.IO.Path.GetFullPath(TIFfile), System.IO.Path.GetFileNameWithoutExtension(TIFfile) + "_" + counter.ToString + ".tif")
                TIFfile = fullPath + "\" + System.IO.Path.GetFileNameWithoutExtension(TIFfile) + "_" + counter.ToString + ".tif"
            End If
            ' Zero margins let each image cover the whole A4 page.
            Dim mydoc As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 0, 0, 0, 0)
            pdfStream = New FileStream(fullPath + "\" + filename + ".pdf", FileMode.Create)
            Dim mywriter As iTextSharp.text.pdf.PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(mydoc, pdfStream)
            mybmp = New System.Drawing.Bitmap(TIFfile.Replace("\", "/"))
            ' Each frame of the TIF becomes one PDF page.
            Dim pages As Integer = mybmp.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
            Dim cb As iTextSharp.text.pdf.PdfContentByte
            Dim picture As iTextSharp.text.Image

            mydoc.Open()
            cb = mywriter.DirectContent

            For i As Integer = 0 To pages - 1
                mybmp.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, i)
                ' Reads whichever frame SelectActiveFrame last selected on the bitmap.
                picture = iTextSharp.text.Image.GetInstance(mybmp, System.Drawing.Imaging.ImageFormat.Tiff)
                picture.SetAbsolutePosition(0, 0)
                ' Height and width are scaled separately to the page size, so every frame is
                ' stretched to exactly A4 without keeping its aspect ratio.
                picture.ScaleAbsoluteHeight(mydoc.PageSize.Height)
                picture.ScaleAbsoluteWidth(mydoc.PageSize.Width)
                cb.AddImage(picture)
                mydoc.NewPage()
            Next
            mydoc.Close()
            mybmp.Dispose()
            ' The TIF is deleted only once its PDF is written.
            File.Delete(TIFfile)

        Catch ex As Exception
            SharedSubs.WriteToLogFile("ERROR: Could not create PDF from TIF")
            If mybmp IsNot Nothing Then mybmp.Dispose()
            If pdfStream IsNot Nothing Then pdfStream.Close()
            ' The TIF is kept and its path returned, so the document is not lost.
            Return TIFfile
        End Try
        Return fullPath + "\" + filename + ".pdf"
    End Function
End Module
