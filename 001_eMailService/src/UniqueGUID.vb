Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Module UniqueGUID
    ''' <summary>
    ''' Builds a file-name stem chosen by the emailFileName setting, then appends the current minute
    ''' and the first five characters of a new GUID.
    ''' </summary>
    Public Function myGUID() As String
        Dim myGUIDvar As String

        Try
            ' An address without "@" (or none, as in the folder service) makes Left throw here, and the
            ' Catch gives the plain name.
            Dim AtPosition As Integer
            AtPosition = InStr(Globals.OutgoingSMTPtoAddress, "@")
            Dim EmailDoamin As String = Mid(Globals.OutgoingSMTPtoAddress, AtPosition + 1, Len(Globals.OutgoingSMTPtoAddress))
            Dim EmailUser As String = Left(Globals.OutgoingSMTPtoAddress, Len(Globals.OutgoingSMTPtoAddress) - (Len(Globals.OutgoingSMTPtoAddress) - AtPosition + 1))

            If Globals.emailFileName = "{All After @}" Then
                myGUIDvar = EmailDoamin & Globals.DelChar & Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            ElseIf Globals.emailFileName = "{All Before @}" Then
                myGUIDvar = EmailUser & Globals.DelChar & Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            ElseIf Globals.emailFileName = "{Email Subject}" Then
                SharedSubs.WriteToLogFile("{Email Subject} = " & Globals.OutgoingSMTPsubject)
                myGUIDvar = Globals.OutgoingSMTPsubject & Globals.DelChar & Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            ElseIf Globals.emailFileName = "{Full email address}" Then
                SharedSubs.WriteToLogFile("{Full email address} = " & Globals.OutgoingSMTPtoAddress)
                myGUIDvar = Globals.OutgoingSMTPtoAddress & Globals.DelChar & Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            ElseIf Globals.emailFileName = "{All Before @}#{All After @}" Then
                SharedSubs.WriteToLogFile("{All Before @}#{All After @} = " & EmailUser & Globals.DelChar & EmailDoamin)
                ' With DelChar "-" at minute 7, this gives for example "user-host.net-7a1b2c". The
                ' sanitising step below then turns each "-" into "_".
                myGUIDvar = EmailUser & Globals.DelChar & EmailDoamin & Globals.DelChar & Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            Else ' this is if globals.emailFileName are empty 
                ' Any unrecognised or empty setting gives only the minute and the GUID fragment.
                myGUIDvar = Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
            End If
        Catch ex As Exception
            myGUIDvar = Now.Minute & Left(System.Guid.NewGuid().ToString(), 5)
        End Try

        If myGUIDvar = "" Then myGUIDvar = Now.Minute & Left(System.Guid.NewGuid().ToString(), 5) = myGUIDvar

        'Strip out any characters that Windows does not allow in file names.
        myGUIDvar = Regex.Replace(myGUIDvar, "[^0-9a-zA-Z.@_# ]+?", "_")

        ' Only letters, digits, ".", "@", "_", "#" and space survive. Because the pattern is lazy,
        ' each disallowed character becomes its own underscore.
        SharedSubs.WriteToLogFile("GUID = " & myGUIDvar)
        Return myGUIDvar
    End Function
End Module
