Imports System.Data.OleDb
Imports System.IO

Friend Module ReplyList
    ''' <summary>
    ''' Returns the strings "True" or "False", not a Boolean. It gives "True" when DoNotReplyList
    ''' has a row for this address whose success or failure flag, chosen by SuccessFailed, holds the
    ''' text 'True'.
    ''' </summary>
    Function CheckReplyList(email As String, SuccessFailed As String) As String
        'open Batch.mdb
        Dim DIstReply As OleDbConnection = Nothing
        ' The list lives in Batch.mdb inside Globals.WorkingFolder and is opened through the Jet
        ' 4.0 OLE DB provider, so that provider must be installed on the machine.
        DIstReply = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Globals.WorkingFolder + "\Batch.mdb;")
        DIstReply.Open()

        Dim daList As OleDbDataAdapter = Nothing
        ' Only the exact value "Success" selects the Reply_Success flag; any other value,
        ' including Nothing, checks Reply_Failed instead.
        If SuccessFailed = "Success" Then
            daList = New OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Success = 'True'", DIstReply)
        Else
            daList = New OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Failed = 'True'", DIstReply)
        End If
        ' OLE DB binds ? placeholders by position, so the parameter name is never matched against
        ' the query. A Nothing email is sent as an empty string.
        daList.SelectCommand.Parameters.AddWithValue("@Reply_email", If(email, String.Empty))
        Dim myDataSet As DataSet = New DataSet()
        SharedSubs.WriteToLogFile("fill Dataset")
        daList.Fill(myDataSet)
        DIstReply.Close()

        SharedSubs.WriteToLogFile("Start getting index rows")
        For Each myRow As DataRow In myDataSet.Tables(0).Rows
            ' The query already filters on the address, so this is a second check on the returned
            ' column, without regard to case as the query's. The first matching row ends the search.
            If LCase(myRow("Reply_email")) = LCase(email) Then
                SharedSubs.WriteToLogFile("Reply email = " + email)
                CheckReplyList = "True"
                Return CheckReplyList
            End If
        Next
        ' Reached when no row came back, for example when the address is not listed or its flag
        ' for this outcome is not 'True'.
        CheckReplyList = "False"
        SharedSubs.WriteToLogFile("If no match in the ReplyList")
        Return CheckReplyList
    End Function

End Module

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

Friend Module TMPmove_merge
    ''' <summary>
    ''' DownloadOption must equal one of the literal strings below exactly; any other value leaves
    ''' TMP and its files untouched. myArray holds source PDF paths, which are merged in their array
    ''' order.
    ''' </summary>
    Sub MoveMerge(ByVal DownloadOption As String, ByVal myArray As Array)
        If DownloadOption = "email only" Then
            Try

                ' Only the body PDF, named from Globals.MailUID, is kept. It is moved out of TMP
                ' under a new name, and the rest of TMP, attachments included, is deleted.
                My.Computer.FileSystem.MoveFile(Globals.eMailAttachmentPath + "TMP\" + Globals.MailUID + "_BODY.pdf", Globals.eMailAttachmentPath + UniqueGUID.myGUID() + "_mail" + ".PDF")
                My.Computer.FileSystem.DeleteDirectory(Globals.eMailAttachmentPath + "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                SharedSubs.WriteToLogFile("ERROR: " + ex.Message)
            End Try
        End If
        If DownloadOption = "All Attachments in one file (No email)" Then
            Try
                ' The merged file is written inside TMP first and then moved out. TMP is removed
                ' only after the move succeeds.
                Dim mergeFileOnly As String = UniqueGUID.myGUID() + "Merged.pdf"
                MergePDF.MergeFiles(Globals.eMailAttachmentPath + "TMP\" + mergeFileOnly, myArray)
                SharedSubs.WriteToLogFile("Try moving file " + mergeFileOnly + " from TMP folder")
                ' MergeFiles catches its own errors, so after a failed merge no merged file exists
                ' here. TMP may also have been moved to the error folder by then, so this move
                ' throws and the catch below logs it.
                My.Computer.FileSystem.MoveFile(Globals.eMailAttachmentPath + "TMP\" + mergeFileOnly, Globals.eMailAttachmentPath + mergeFileOnly)
                My.Computer.FileSystem.DeleteDirectory(Globals.eMailAttachmentPath + "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                SharedSubs.WriteToLogFile("ERROR: " + ex.Message)
            End Try
        End If
        ' Both the first-page and last-page variants share this branch. Where the body lands
        ' depends only on the order already in myArray, because nothing here reorders it.
        If DownloadOption = "email and attachments in one file (email first page)" Or DownloadOption = "email and attachments in one file (email last page)" Then

            Try
                Dim mergedFile As String = UniqueGUID.myGUID() + "Merged.pdf"
                MergePDF.MergeFiles(Globals.eMailAttachmentPath + "TMP\" + mergedFile, myArray)
                SharedSubs.WriteToLogFile("Try moving file " + mergedFile + " from TMP folder")
                My.Computer.FileSystem.MoveFile(Globals.eMailAttachmentPath + "TMP\" + mergedFile, Globals.eMailAttachmentPath + mergedFile)
                My.Computer.FileSystem.DeleteDirectory(Globals.eMailAttachmentPath + "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                SharedSubs.WriteToLogFile(ex.Message + "TMPmove_merge.VB")
            End Try
        End If

        ' Makes one two-file merge per attachment, with the body PDF placed first or last. So n
        ' attachments give n output files, each holding its own copy of the body.
        If DownloadOption = "email and attachments in separate files (email first page)" Or DownloadOption = "email and attachments in separate files (email last page)" Then
            'move each file in array with maild_BODY.pdf
            Try
                For Each item In myArray
                    Dim sourceFiles As String()
                    ' Only the substring "first" tells the two option texts apart.
                    If DownloadOption.Contains("first") Then
                        sourceFiles = {Globals.eMailAttachmentPath + "TMP\" + Globals.MailUID + "_BODY.pdf", item}
                    Else
                        sourceFiles = {item, Globals.eMailAttachmentPath + "TMP\" + Globals.MailUID + "_BODY.pdf"}

                    End If
                    Dim mergedFile As String = UniqueGUID.myGUID() + "Merged.pdf"
                    MergePDF.MergeFiles(Globals.eMailAttachmentPath + "TMP\" + mergedFile, sourceFiles)
                    SharedSubs.WriteToLogFile("Try moving file " + mergedFile + " from TMP folder")
                    My.Computer.FileSystem.MoveFile(Globals.eMailAttachmentPath + "TMP\" + mergedFile, Globals.eMailAttachmentPath + mergedFile)
                Next
                ' TMP is deleted only after every item has been merged and moved. An exception on
                ' one item skips the remaining items and leaves TMP in place.
                My.Computer.FileSystem.DeleteDirectory(Globals.eMailAttachmentPath + "TMP\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                SharedSubs.WriteToLogFile("ERROR: " + ex.Message)
            End Try
        End If
    End Sub
End Module
