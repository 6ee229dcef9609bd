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

End Namespace
