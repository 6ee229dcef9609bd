' Plain stand-in for Kofax Capture's import module (Kofax.AscentCaptureModule), written for this project.
' A batch is kept in memory; CloseBatch writes it as a readable folder under %KOFAX_BATCHES%.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions

Namespace Kofax.AscentCaptureModule

    Public Class ImportLogin
        Public Function Login(UserName As String, Password As String) As Application
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("KOFAX_BATCHES")) Then
                Throw New Exception("Kofax login failed: KOFAX_BATCHES is not set, no capture system to log in to.")
            End If
            Return New Application()
        End Function

        Public Sub Logout()
        End Sub
    End Class

    Public Class Application
        Private _batch As Batch

        Public Function CreateBatch(BatchClassName As String, BatchName As String) As Batch
            DeleteBatch()
            _batch = New Batch(BatchClassName, BatchName)
            Return _batch
        End Function

        Public Sub CloseBatch()
            If _batch Is Nothing Then Throw New Exception("No open batch.")
            Dim b = _batch
            Dim root = Environment.GetEnvironmentVariable("KOFAX_BATCHES")
            Dim dir = Path.Combine(root, Regex.Replace(b.Name, "[^\p{L}\p{Nd}_.-]", "_") & "_" & b.UniqueID)
            Directory.CreateDirectory(dir)
            For Each f In Directory.GetFiles(b.Staging)
                File.Copy(f, Path.Combine(dir, Path.GetFileName(f)), True)
            Next
            Dim nl = Environment.NewLine
            Dim sb As New System.Text.StringBuilder()
            sb.Append("Class: " & b.BatchClassName & nl & "Name: " & b.Name & nl & "Priority: " & b.Priority & nl)
            For Each kv In b.Fields
                sb.Append("BatchField " & kv.Key & " = " & kv.Value.Value & nl)
            Next
            Dim n = 0
            For Each d In b.Docs
                n += 1
                sb.Append("Document " & n & " (" & d.FormTypeName & ", " & d.PageCount & " pages)" & nl)
                For Each kv In d.Fields
                    sb.Append("  IndexField " & kv.Key & " = " & kv.Value.Value & nl)
                Next
                For Each p In d.Pages
                    sb.Append("  Page " & p.FileName & " p" & p.PageNumber & nl)
                Next
            Next
            For Each p In b.Loose
                sb.Append("LoosePage " & p.FileName & " p" & p.PageNumber & nl)
            Next
            File.WriteAllText(Path.Combine(dir, "batch.txt"), sb.ToString())
            DeleteBatch()
        End Sub

        Public Sub DeleteBatch()
            If _batch Is Nothing Then Return
            If Directory.Exists(_batch.Staging) Then Directory.Delete(_batch.Staging, True)
            _batch = Nothing
        End Sub
    End Class

    Public Class BatchField
        Public Property Value As String = ""
    End Class

    Public Class IndexField
        Public Property Value As String = ""
    End Class

    Public Class Batch
        Private Shared _lastId As Integer
        Friend ReadOnly Fields As New Dictionary(Of String, BatchField)
        Friend ReadOnly Docs As New List(Of Document)
        Friend ReadOnly Loose As New Pages()
        Friend ReadOnly Staging As String

        Public Property Name As String
        Public ReadOnly Property BatchClassName As String
        Public Property Priority As Integer
        Public ReadOnly Property UniqueID As Integer

        Friend Sub New(className As String, batchName As String)
            BatchClassName = className
            Name = batchName
            UniqueID = Threading.Interlocked.Increment(_lastId)
            Staging = Path.Combine(Path.GetTempPath(), "kofax-stub-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Staging)
        End Sub

        Public Function BatchFields(Name As String) As BatchField
            If Not Fields.ContainsKey(Name) Then Fields(Name) = New BatchField()
            Return Fields(Name)
        End Function

        Public ReadOnly Property DocumentCount As Integer
            Get
                Return Docs.Count
            End Get
        End Property

        Public ReadOnly Property LoosePageCount As Integer
            Get
                Return Loose.Count
            End Get
        End Property

        Public Function Documents() As List(Of Document)
            Return New List(Of Document)(Docs)
        End Function

        Public Function ImportFile(FileName As String) As Pages
            If Not File.Exists(FileName) Then Throw New Exception("Cannot import '" & FileName & "': file not found.")
            Dim count As Integer
            Select Case Path.GetExtension(FileName).ToLowerInvariant()
                Case ".pdf"
                    Dim pdf = System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(FileName))
                    If Not pdf.StartsWith("%PDF") Then Throw New Exception("Cannot import '" & FileName & "': not a PDF file.")
                    count = Regex.Matches(pdf, "/Type\s*/Page[^s]").Count
                Case ".tif", ".tiff", ".jpg", ".jpeg", ".bmp", ".png", ".gif"
                    Try
                        Using img = Image.FromFile(FileName.Replace("\"c, "/"c))
                            count = If(img.RawFormat.Equals(ImageFormat.Tiff), img.GetFrameCount(FrameDimension.Page), 1)
                        End Using
                    Catch ex As Exception
                        Throw New Exception("Cannot import '" & FileName & "': not a readable image (" & ex.Message & ").", ex)
                    End Try
                Case Else
                    Throw New Exception("Cannot import '" & FileName & "': unsupported file type.")
            End Select
            If count < 1 Then Throw New Exception("Cannot import '" & FileName & "': no pages found.")
            Dim name = Path.GetFileName(FileName)
            File.Copy(FileName, Path.Combine(Staging, name), True)
            Dim result As New Pages()
            For i = 1 To count
                Dim p As New Page(Me, name, i)
                Loose.Add(p)
                result.Add(p)
            Next
            Return result
        End Function

        Public Function CreateDocument(FormTypeName As String) As Document
            Dim d As New Document(FormTypeName)
            Docs.Add(d)
            Return d
        End Function

        Public Sub DeleteDocument(Doc As Document)
            Docs.Remove(Doc)
        End Sub
    End Class

    Public Class Document
        Private Shared _lastId As Integer
        Friend ReadOnly Fields As New Dictionary(Of String, IndexField)

        Public ReadOnly Property UniqueID As Integer = Threading.Interlocked.Increment(_lastId)
        Public ReadOnly Property FormTypeName As String
        Public ReadOnly Property Pages As New Pages()

        Friend Sub New(formType As String)
            FormTypeName = formType
        End Sub

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pages.Count
            End Get
        End Property

        Public Function IndexFields(Name As String) As IndexField
            If Not Fields.ContainsKey(Name) Then Fields(Name) = New IndexField()
            Return Fields(Name)
        End Function
    End Class

    Public Class Pages
        Implements IEnumerable(Of Page)
        Private ReadOnly _list As New List(Of Page)

        Friend Sub Add(p As Page)
            _list.Add(p)
        End Sub

        Friend Sub Remove(p As Page)
            _list.Remove(p)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Page
            Get
                Return _list(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
            Return _list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class Page
        Private _owner As Pages

        Public ReadOnly Property FileName As String
        Public ReadOnly Property PageNumber As Integer

        Friend Sub New(b As Batch, file As String, number As Integer)
            FileName = file
            PageNumber = number
            _owner = b.Loose
        End Sub

        Public Sub MoveToDocument(Doc As Document)
            _owner.Remove(Me)
            Doc.Pages.Add(Me)
            _owner = Doc.Pages
        End Sub
    End Class

End Namespace
