''' <summary>
''' Writes to the given file only trace output whose category is "Mail.dll". The category overloads
''' drop all other output; overloads without a category are not overridden.
''' </summary>
Friend Class MyListener
    Inherits System.Diagnostics.TextWriterTraceListener

    Sub New(ByVal fileName As String)
        MyBase.New(fileName)
    End Sub

    Public Overrides Sub Write(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then MyBase.Write(message, category)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        If category = "Mail.dll" Then MyBase.WriteLine(message, category)
    End Sub
End Class
