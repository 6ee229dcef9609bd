Imports System.Data.OleDb

Friend Module ReplyList
    ''' <summary>
    ''' Returns the strings "True" or "False", not a Boolean. It gives "True" when DoNotReplyList
    ''' has a row for this address whose success or failure flag, chosen by SuccessFailed, holds the
    ''' text 'True'.
    ''' </summary>
    Function CheckReplyList(email As String, SuccessFailed As String) As String
        'open Batch.mdb
        Dim DIstReply As OleDbConnection = Nothing
        ' The list lives in Batch.mdb inside Globals.WorkingFolder and is opened through the Jet
        ' 4.0 OLE DB provider, so that provider must be installed on the machine.
        DIstReply = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Globals.WorkingFolder + "\Batch.mdb;")
        DIstReply.Open()

        Dim daList As OleDbDataAdapter = Nothing
        ' Only the exact value "Success" selects the Reply_Success flag; any other value,
        ' including Nothing, checks Reply_Failed instead.
        If SuccessFailed = "Success" Then
            daList = New OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Success = 'True'", DIstReply)
        Else
            daList = New OleDbDataAdapter("select * from DoNotReplyList where Reply_email = ? AND Reply_Failed = 'True'", DIstReply)
        End If
        ' OLE DB binds ? placeholders by position, so the parameter name is never matched against
        ' the query. A Nothing email is sent as an empty string.
        daList.SelectCommand.Parameters.AddWithValue("@Reply_email", If(email, String.Empty))
        Dim myDataSet As DataSet = New DataSet()
        SharedSubs.WriteToLogFile("fill Dataset")
        daList.Fill(myDataSet)
        DIstReply.Close()

        SharedSubs.WriteToLogFile("Start getting index rows")
        For Each myRow As DataRow In myDataSet.Tables(0).Rows
            ' The query already filters on the address, so this is a second check on the returned
            ' column, without regard to case as the query's. The first matching row ends the search.
            If LCase(myRow("Reply_email")) = LCase(email) Then
                SharedSubs.WriteToLogFile("Reply email = " + email)
                CheckReplyList = "True"
                Return CheckReplyList
            End If
        Next
        ' Reached when no row came back, for example when the address is not listed or its flag
        ' for this outcome is not 'True'.
        CheckReplyList = "False"
        SharedSubs.WriteToLogFile("If no match in the ReplyList")
        Return CheckReplyList
    End Function

End Module
