''' <summary>
''' The data of Files.Template, the mail sent when a file goes to the error folder: the file, its
''' profile and message, and one item for each other file in the error folder.
''' </summary>
Public Class Order
    Public Property ErrorFile As String
    Public Property ProfileName As String
    Public Property ErrorMessage As String
    Public Property Header_Errorfiles As String
    Public Property Header_ProfileName As String
    Public Property FilesHeader As String
    Public Property Items As New List(Of OrderItem)
End Class

Public Class OrderItem
    Public Property FileName As String
    Public Property ProfileName As String
    Public Property Number As Integer

    Public Sub New(ByVal FileName As String, ByVal ProfileName As String, ByVal Number As Integer)
        Me.FileName = FileName
        Me.ProfileName = ProfileName
        Me.Number = Number
    End Sub
End Class
