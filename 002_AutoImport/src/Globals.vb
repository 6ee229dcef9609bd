''' <summary>
''' Values shared by the whole service. Settings are read once from the registry key of the service,
''' each under the variable's own name; profile values are filled by StartImport from table Batch1;
''' the rest are run-time values. RegistryKey and Setting are eMailService's, as both services read the
''' same key. Path is the watched folder of the current row: the code names
''' System.IO.Path in full where it means the class.
''' </summary>
Module Globals
    ' Settings
    Public WorkingFolder As String = Setting("WorkingFolder")
    Public LogPath As String = Setting("LogPath")
    Public LoggingToFile As String = Setting("LoggingToFile", "0")
    Public SyncTime As Integer = CInt(Setting("SyncTime", "60000"))
    Public ImportBetween As String = Setting("ImportBetween", "0")
    Public ImportBetweenStart As Date = CDate(Setting("ImportBetweenStart", "00:00"))
    Public ImportBetweenEnd As Date = CDate(Setting("ImportBetweenEnd", "23:59"))
    Public RestartCount As Integer = CInt(Setting("RestartCount", "100"))
    Public UserprofilUsername As String = Setting("UserprofilUsername")
    Public UserProfilPassword As String = Setting("UserProfilPassword")
    Public BackUpYesNo As String = Setting("BackUpYesNo", "0")
    Public BackUpFolder As String = Setting("BackUpFolder")
    Public DayBackUp As Integer = CInt(Setting("DayBackUp", "0"))
    Public DeleteLogFilesAfter As Integer = CInt(Setting("DeleteLogFilesAfter", "0"))
    Public UnsupportedFilePath As String = Setting("UnsupportedFilePath")
    Public MoveWrongFileType As String = Setting("MoveWrongFileType", "0")
    Public MaxFileSize As Long = CLng(Setting("MaxFileSize", "0"))
    Public MinFileSize As Long = CLng(Setting("MinFileSize", "0"))
    Public MaxDocumentInBatch As Integer = CInt(Setting("MaxDocumentInBatch", "0"))
    Public Statistics As String = Setting("Statistics", "0")
    Public BatchNaming As String = Setting("BatchNaming")
    Public DelChar As String = Setting("DelChar")
    Public FileLength As Integer = CInt(Setting("FileLength", "100"))
    Public CSV_FileExtension As String = Setting("CSV_FileExtension", "csv")
    Public CSV_splitCHAR As String = Setting("CSV_splitCHAR", ";")
    Public CSV_FileDelMove As String = Setting("CSV_FileDelMove", "0")
    Public ConvertFiles As String = Setting("ConvertFiles", "0")
    Public unZIPenabled As String = Setting("unZIPenabled", "NO")
    Public RecreatePDF As String = Setting("RecreatePDF", "0")
    Public PDFversionFF As String = Setting("PDFversionFF", "1,4")
    Public CheckPDF As String = Setting("CheckPDF", "0")
    Public CheckPDFmoveORdelete As String = Setting("CheckPDFmoveORdelete", "Move")
    Public CheckSecuredPDF As String = Setting("CheckSecuredPDF", "NO")
    Public CheckSecPDFmoveORbreak As String = Setting("CheckSecPDFmoveORbreak", "Move")
    Public CheckModifiedTime As String = Setting("CheckModifiedTime", "0")
    Public CheckModifiedTimeSEC As Integer = CInt(Setting("CheckModifiedTimeSEC", "0"))
    Public CheckColorPDF As String = Setting("CheckColorPDF", "NO")
    Public CheckColPDFconvertORmove As String = Setting("CheckColPDFconvertORmove", "Convert")
    Public BWThreshold As String = Setting("BWThreshold", "5")
    Public ResizeBigPDF As String = Setting("ResizeBigPDF", "0")
    Public NormalizeONOFF As String = Setting("NormalizeONOFF", "0")
    Public LessDPI As Integer = CInt(Setting("LessDPI", "200"))
    Public MoreDPi As Integer = CInt(Setting("MoreDPi", "300"))
    Public ResizeDPI As Integer = CInt(Setting("ResizeDPI", "300"))
    Public SendemailToONOFF As String = Setting("SendemailToONOFF", "0")
    Public StartaProgramONOFF As String = Setting("StartaProgramONOFF", "0")
    Public WriteToEventViewerONOFF As String = Setting("WriteToEventViewerONOFF", "0")
    Public StartaProgramUNC As String = Setting("StartaProgramUNC")
    Public FreqTime As Integer = CInt(Setting("FreqTime", "0"))
    Public OutgoingSMTPsrv As String = Setting("OutgoingSMTPsrv")
    Public OutgoingSMTPport As String = Setting("OutgoingSMTPport", "25")
    Public OutgoingSMTPencryption As String = Setting("OutgoingSMTPencryption", "None")
    Public OutgoingSMTPfromAddress As String = Setting("OutgoingSMTPfromAddress")
    Public OutgoingSMTPfolderToAddress As String = Setting("OutgoingSMTPfolderToAddress")
    Public OutgoingSMTPusername As String = Setting("OutgoingSMTPusername")
    Public OutgoingSMTPpassword As String = Setting("OutgoingSMTPpassword")
    Public AuthenticationYESNO As String = Setting("AuthenticationYESNO", "0")

    ' Profile values, one row of table Batch1 at a time
    Public Path, SubFolder, BatchName, PUID, FormType, FileTypes, Separation, Prio, BatchDescription, ProfileName As String
    Public SetIndexField, CSVfile, FilesInFolder, NewBatchSubfolder, DeleteSubfolder As String
    Public BatchFieldsEnabled, BatchFieldName01, BatchFieldValue01, BatchFieldName02, BatchFieldValue02, BatchFieldName03, BatchFieldValue03 As String

    ' Run-time values
    Public CheckStartOK As String = "1"
    Public DoNotImport As String = "0"
    Public BatchCreated As String = "0"
    Public SubFolderChangeCreate As String = ""
    Public ReloginCounter As Integer = 0
    Public FreqDateTime As Date
    Public ConnectionString As String
    Public cn As System.Data.OleDb.OleDbConnection
    Public db As System.Data.OleDb.OleDbDataAdapter
    Public m_oImportLogin As Kofax.AscentCaptureModule.ImportLogin
    Public m_oApp As Kofax.AscentCaptureModule.Application
    Public m_oBatch As Kofax.AscentCaptureModule.Batch
    Public oDocument As Kofax.AscentCaptureModule.Document
    Public oPages As Kofax.AscentCaptureModule.Pages
    Public PageCount As Integer
    Public CSV_Array As String()
    Public CSV_myGUID, FileExtension, SubDirPath, LastFolderinSUBdir, FullPathOrgFilenameResize As String
    Public File_Name, File_CreationTime, ErrorFileFullName, ErrorFileName, AI_DocID As String
    Public GlobalFile As System.IO.FileInfo
    Public Indexfield_Name, Indexfield_Value As String
    Public sLog As String = "Application"
    Public sMachine As String = "."
    Public sSource As String = "Autoimport - Folder"
End Module
