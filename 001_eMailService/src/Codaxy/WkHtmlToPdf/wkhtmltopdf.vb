Imports System.IO, System.ComponentModel, System.Threading

Namespace Codaxy.WkHtmlToPdf
Public Class PdfConvertException
    Inherits Exception

    Public Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class

''' <summary>
''' Carries a fixed message and derives from PdfConvertException, so a catch for the base type also
''' catches timeouts.
''' </summary>
Public Class PdfConvertTimeoutException
    Inherits PdfConvertException

    Sub New()
        MyBase.New("HTML to PDF conversion process has not finished in the given period.")
    End Sub
End Class

''' <summary>
''' Holds the possible destinations of a converted PDF: a file path, a stream, or a callback given
''' the PdfDocument and its bytes.
''' </summary>
Public Class PdfOutput
    Public Property OutputFilePath As String
    Public Property OutputStream As Stream
    Public Property OutputCallback As Action(Of PdfDocument, Byte())
End Class

''' <summary>
''' The HTML page that a conversion reads.
''' </summary>
Public Class PdfDocument
    Public Property Url As String
End Class

''' <summary>
''' Turns an HTML file into a PDF file with the wkhtmltopdf program, within Timeout milliseconds.
''' </summary>
Public Class PdfConvert
    Public Shared Property Timeout As Integer = 60000

    Public Shared Sub ConvertHtmlToPdf(htmlFile As String, pdfFile As String)
        ConvertHtmlToPdf(New PdfDocument With {.Url = htmlFile}, New PdfOutput With {.OutputFilePath = pdfFile})
    End Sub

    Public Shared Sub ConvertHtmlToPdf(document As PdfDocument, output As PdfOutput)
        ' wkhtmltopdf is a native program: it gets "/" where the service joins paths with "\".
        Dim si As New ProcessStartInfo("wkhtmltopdf", "-q """ & document.Url.Replace("\", "/") & """ """ & output.OutputFilePath.Replace("\", "/") & """") With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
        si.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
        Using p As Process = Process.Start(si)
            Dim errorText = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(Timeout) Then
                p.Kill()
                Throw New PdfConvertTimeoutException()
            End If
            If p.ExitCode <> 0 Then Throw New PdfConvertException("HTML to PDF conversion failed: " & errorText.Result)
        End Using
    End Sub
End Class

End Namespace
