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
