''' <summary>
''' Passwords are stored as base64 text in the settings; this turns them back into plain text.
''' </summary>
Module Encode_Decode
    Public Function base64Decode(ByVal Data As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(Data, "")))
    End Function
End Module
