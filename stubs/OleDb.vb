'Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0), which no machine here has, in place of
'Mono's System.Data.OleDb, which is not implemented: only the members that WebApp2 calls. It hands the
'given SQL, unchanged, to SQLite (Mono.Data.Sqlite) on the connection string's Data Source.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Sqlite As Mono.Data.Sqlite.SqliteConnection

        Public Sub Open()
            Dim source As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            source.Remove("Provider")
            Sqlite = New Mono.Data.Sqlite.SqliteConnection(source.ConnectionString)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Sqlite As Mono.Data.Sqlite.SqliteCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Sqlite = New Mono.Data.Sqlite.SqliteCommand(cmdText, connection.Sqlite)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return New Mono.Data.Sqlite.SqliteDataAdapter(SelectCommand.Sqlite).Fill(dataSet, srcTable)
        End Function
    End Class
End Namespace
