Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class MergePDF
    ''' <summary>
    ''' Merge pdf files.
    ''' </summary>
    ''' <param name="destinationFile">Merged pdf file.</param>
    ''' <param name="sourceFiles">Pdf files to be merged.</param>
    Public Shared Sub MergeFiles(ByVal destinationFile As String, ByVal sourceFiles As String())
        Dim reader As List(Of PdfReader) = New List(Of PdfReader)()
        Dim output As FileStream = Nothing

        Try
            Dim f As Integer = 0
            reader.Add(New PdfReader(sourceFiles(f)))
            Dim pageCount = reader(f).NumberOfPages
            ' The output starts at the size of the first source page, and every page resets its
            ' size before NewPage.
            Dim document As Document = New Document(reader(f).GetPageSizeWithRotation(1))
            output = New FileStream(destinationFile, FileMode.Create)
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, output)
            document.Open()
            Dim cb As PdfContentByte = writer.DirectContent
            Dim [to] As PdfImportedPage

            While f < sourceFiles.Length

                Dim i As Integer = 0

                ' i is raised before use because PDF page numbers start at 1, so pages 1 through
                ' pageCount are copied.
                While i < pageCount

                    i += 1
                    document.SetPageSize(reader(f).GetPageSizeWithRotation(i))
                    document.NewPage()
                    [to] = writer.GetImportedPage(reader(f), i)
                    Dim rotation = reader(f).GetPageRotation(i)

                    If rotation = 90 OrElse rotation = 270 Then
                        ' For pages rotated 90 or 270 degrees, this matrix maps a point (x, y) to
                        ' (y, H − x), where H is the rotated page height. This turns the imported
                        ' content a quarter turn and shifts it up by H.
                        cb.AddTemplate([to], 0, -1.0F, 1.0F, 0, 0, reader(f).GetPageSizeWithRotation(i).Height)
                    Else
                        cb.AddTemplate([to], 1.0F, 0, 0, 1.0F, 0, 0)
                    End If
                End While

                f += 1

                If f < sourceFiles.Length Then
                    ' Each reader opens only after the previous file is done, and all readers stay
                    ' in the list until the document is closed.
                    reader.Add(New PdfReader(sourceFiles(f)))
                    pageCount = reader(f).NumberOfPages
                End If
            End While

            document.Close()

            For i As Integer = 0 To reader.Count - 1
                reader(i).Close()
            Next
        Catch ex As Exception
            SharedSubs.WriteToLogFile(ex.Message)
            If output IsNot Nothing Then output.Close()
            For i As Integer = 0 To reader.Count - 1
                reader(i).Close()
            Next
            Try
                ' On failure, the whole TMP folder is moved into the error folder under a
                ' subfolder named by Globals.MailUID.
                Directory.Move(Globals.eMailAttachmentPath & "TMP\", Globals.emailErrorFolder & Globals.MailUID)
            Catch e As Exception
                SharedSubs.WriteToLogFile("ERROR: " + e.Message)
            End Try
        End Try
    End Sub
End Class
