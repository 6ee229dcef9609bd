' Stand-in for iTextSharp 5 over iTextSharp.LGPLv2.Core, written for this project.
' Each class holds the LGPLv2.Core object it wraps (field O) and calls it late-bound.
Option Strict Off

Imports System.Reflection

Namespace iTextSharp
    Friend Module Lgpl
        Function T(name As String) As Type
            Return Type.GetType(name & ", iTextSharp.LGPLv2.Core", True)
        End Function

        Function Create(name As String, ParamArray args() As Object) As Object
            Try
                Return Activator.CreateInstance(T(name), args)
            Catch ex As TargetInvocationException
                Throw Map(ex.InnerException)
            End Try
        End Function

        Function CallShared(name As String, method As String, ParamArray args() As Object) As Object
            Try
                Return T(name).InvokeMember(method, BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing, args)
            Catch ex As TargetInvocationException
                Throw Map(ex.InnerException)
            End Try
        End Function

        Function Map(ex As Exception) As Exception
            If ex.GetType().Name = "BadPasswordException" Then Return New text.exceptions.BadPasswordException(ex.Message, ex)
            Return ex
        End Function
    End Module
End Namespace

Namespace iTextSharp.text
    Public Class Rectangle
        Friend ReadOnly O As Object
        Friend Sub New(inner As Object)
            O = inner
        End Sub
        Public ReadOnly Property Width As Single
            Get
                Return O.Width
            End Get
        End Property
        Public ReadOnly Property Height As Single
            Get
                Return O.Height
            End Get
        End Property
    End Class

    Public Class PageSize
        Public Shared ReadOnly A4 As New Rectangle(T("iTextSharp.text.PageSize").GetField("A4").GetValue(Nothing))
    End Class

    Public Class Document
        Implements IDisposable
        Friend ReadOnly O As Object
        Public Sub New(pageSize As Rectangle)
            O = Create("iTextSharp.text.Document", pageSize.O)
        End Sub
        Public Sub New(pageSize As Rectangle, marginLeft As Single, marginRight As Single, marginTop As Single, marginBottom As Single)
            O = Create("iTextSharp.text.Document", pageSize.O, marginLeft, marginRight, marginTop, marginBottom)
        End Sub
        Public ReadOnly Property PageSize As Rectangle
            Get
                Return New Rectangle(O.PageSize)
            End Get
        End Property
        Public Sub Open()
            O.Open()
        End Sub
        Public Function NewPage() As Boolean
            Return O.NewPage()
        End Function
        Public Function SetPageSize(pageSize As Rectangle) As Boolean
            Return O.SetPageSize(pageSize.O)
        End Function
        Public Sub Close()
            O.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            O.Dispose()
        End Sub
    End Class

    Public Class Image
        Friend ReadOnly O As Object
        Private Sub New(inner As Object)
            O = inner
        End Sub
        ''' <summary>Saves the bitmap (its active frame) in the given format and reads those bytes.
        ''' TIFF is saved as PNG (lossless): Mono's libgdiplus writes a broken TIFF to a stream and
        ''' puts every frame, not the active one, into a TIFF file.</summary>
        Public Shared Function GetInstance(image As System.Drawing.Image, format As System.Drawing.Imaging.ImageFormat) As Image
            If format.Equals(System.Drawing.Imaging.ImageFormat.Tiff) Then format = System.Drawing.Imaging.ImageFormat.Png
            Using ms As New MemoryStream()
                image.Save(ms, format)
                Return New Image(CallShared("iTextSharp.text.Image", "GetInstance", ms.ToArray()))
            End Using
        End Function
        Public Sub SetAbsolutePosition(absoluteX As Single, absoluteY As Single)
            O.SetAbsolutePosition(absoluteX, absoluteY)
        End Sub
        Public Sub ScaleAbsoluteHeight(newHeight As Single)
            O.ScaleAbsoluteHeight(newHeight)
        End Sub
        Public Sub ScaleAbsoluteWidth(newWidth As Single)
            O.ScaleAbsoluteWidth(newWidth)
        End Sub
    End Class
End Namespace

Namespace iTextSharp.text.exceptions
    ''' <summary>A user password is needed to open the PDF, and none or a wrong one was given.</summary>
    Public Class BadPasswordException
        Inherits IOException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace

Namespace iTextSharp.text.pdf
    Public Class PdfReader
        Implements IDisposable
        Friend ReadOnly O As Object
        Public Sub New(filename As String)
            Me.New(filename, Nothing)
        End Sub
        ''' <summary>Opens with the user or owner password; a wrong one raises BadPasswordException.</summary>
        Public Sub New(filename As String, ownerPassword As Byte())
            Const R = "iTextSharp.text.pdf.PdfReader"
            Try
                O = If(ownerPassword Is Nothing, Create(R, filename), Create(R, filename, ownerPassword))
            Catch ex As exceptions.BadPasswordException
                ' Ghostscript writes /P unsigned (e.g. 4294967292), which the inner engine misreads as
                ' a wrong password; retry once with the same 32 bits written signed, padded in place.
                Dim latin1 = System.Text.Encoding.GetEncoding(28591)
                Dim raw = latin1.GetString(File.ReadAllBytes(filename))
                Dim fixed = System.Text.RegularExpressions.Regex.Replace(raw, "/P\s*(\d{10})(?!\d)",
                    Function(m) If(CLng(m.Groups(1).Value) > Integer.MaxValue AndAlso CLng(m.Groups(1).Value) <= UInteger.MaxValue,
                                   ("/P " & (CLng(m.Groups(1).Value) - 4294967296L)).PadRight(m.Length), m.Value))
                If fixed = raw Then Throw
                O = If(ownerPassword Is Nothing, Create(R, latin1.GetBytes(fixed)), Create(R, latin1.GetBytes(fixed), ownerPassword))
            End Try
        End Sub
        Public ReadOnly Property NumberOfPages As Integer
            Get
                Return O.NumberOfPages
            End Get
        End Property
        Public ReadOnly Property IsOpenedWithFullPermissions As Boolean
            Get
                Return O.IsOpenedWithFullPermissions
            End Get
        End Property
        Public Function IsEncrypted() As Boolean
            Return O.IsEncrypted()
        End Function
        Public Function GetPageSize(index As Integer) As Rectangle
            Return New Rectangle(O.GetPageSize(index))
        End Function
        Public Function GetPageSizeWithRotation(index As Integer) As Rectangle
            Return New Rectangle(O.GetPageSizeWithRotation(index))
        End Function
        Public Function GetPageRotation(index As Integer) As Integer
            Return O.GetPageRotation(index)
        End Function
        Public Sub Close()
            O.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            O.Dispose()
        End Sub
    End Class

    Public Class PdfImportedPage
        Friend ReadOnly O As Object
        Friend Sub New(inner As Object)
            O = inner
        End Sub
    End Class

    Public Class PdfContentByte
        Friend ReadOnly O As Object
        Friend Sub New(inner As Object)
            O = inner
        End Sub
        Public Sub AddTemplate(template As PdfImportedPage, a As Single, b As Single, c As Single, d As Single, e As Single, f As Single)
            O.AddTemplate(template.O, a, b, c, d, e, f)
        End Sub
        Public Sub AddImage(image As Image)
            O.AddImage(image.O)
        End Sub
    End Class

    Public Class PdfWriter
        Implements IDisposable
        Friend ReadOnly O As Object
        Private Sub New(inner As Object)
            O = inner
        End Sub
        Public Shared Function GetInstance(document As Document, os As Stream) As PdfWriter
            Return New PdfWriter(CallShared("iTextSharp.text.pdf.PdfWriter", "GetInstance", document.O, os))
        End Function
        Public ReadOnly Property DirectContent As PdfContentByte
            Get
                Return New PdfContentByte(O.DirectContent)
            End Get
        End Property
        Public Function GetImportedPage(reader As PdfReader, pageNumber As Integer) As PdfImportedPage
            Return New PdfImportedPage(O.GetImportedPage(reader.O, pageNumber))
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            O.Dispose()
        End Sub
    End Class
End Namespace
