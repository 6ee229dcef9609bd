' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement: it declares
' only the members the services call. The file named by "Data Source" is an SQLite database, opened with
' Mono.Data.Sqlite; "?" parameters bind by position. The Jet database password is ignored.
' Compiled into both services where $(OS) is not Windows_NT; a type declared in source wins over the
' framework's of the same name.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Inner As SqliteConnection
        Private ReadOnly FileName As String

        Public Sub New(ByVal connectionString As String)
            Dim source As String = Text.RegularExpressions.Regex.Match(connectionString, "Data Source=([^;]*)").Groups(1).Value
            ' SQLite is native code: the path gets "/" where the services join with "\".
            FileName = source.Replace("\", "/")
            Inner = New SqliteConnection("Data Source=" & FileName)
        End Sub

        Public Sub Open()
            If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("Could not find file '" & FileName & "'.")
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Inner As SqliteParameterCollection

        Friend Sub New(ByVal inner As SqliteParameterCollection)
            Me.Inner = inner
        End Sub

        ' The name is not matched against the query: OLE DB binds "?" by position.
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqliteParameter
            Dim p As New SqliteParameter() With {.Value = value}
            Inner.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Inner As SqliteCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Inner = New SqliteCommand(cmdText, connection.Inner)
            Parameters = New OleDbParameterCollection(Inner.Parameters)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using adapter As New SqliteDataAdapter(SelectCommand.Inner)
                Return adapter.Fill(dataSet)
            End Using
        End Function
    End Class
End Namespace
