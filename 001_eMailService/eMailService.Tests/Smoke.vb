Public Class Smoke
    <Fact>
    Public Sub Decodes()
        Assert.Equal("abc", Encode_Decode.base64Decode("YWJj"))
    End Sub
End Class
