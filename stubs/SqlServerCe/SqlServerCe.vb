' Stands in for SQL Server Compact (System.Data.SqlServerCe): only the members DB.vb calls, handed on
' to SQLite through Mono's Mono.Data.Sqlite.
Imports System.IO
Imports Mono.Data.Sqlite

Public Class SqlCeConnection
    Implements IDisposable
    Friend ReadOnly Conn As SqliteConnection
    Private ReadOnly FileName As String

    ''' <summary>
    ''' Takes the file from "Data Source='...';" as DB.vb writes it, backslashes turned into the OS
    ''' path separator.
    ''' </summary>
    Public Sub New(connString As String)
        FileName = connString.Split("'"c)(1).Replace("\"c, Path.DirectorySeparatorChar)
        Conn = New SqliteConnection("Data Source=" & FileName)
    End Sub

    Public Sub Open()
        ' Like the real engine a missing file is an error; SQLite would create it.
        If Not File.Exists(FileName) Then Throw New FileNotFoundException("Database file not found.", FileName)
        Conn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub
End Class

Public Class SqlCeCommand
    Implements IDisposable
    Friend ReadOnly Cmd As SqliteCommand
    Public ReadOnly Parameters As SqlCeParameterCollection

    Public Sub New(query As String, conn As SqlCeConnection)
        Cmd = New SqliteCommand(query, conn.Conn)
        Parameters = New SqlCeParameterCollection(Cmd)
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Return Cmd.ExecuteNonQuery()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cmd.Dispose()
    End Sub
End Class

Public Class SqlCeParameterCollection
    Private ReadOnly Cmd As SqliteCommand

    Friend Sub New(cmd As SqliteCommand)
        Me.Cmd = cmd
    End Sub

    Public Sub AddWithValue(name As String, value As Object)
        Cmd.Parameters.AddWithValue(name, value)
    End Sub
End Class

Public Class SqlCeDataAdapter
    Implements IDisposable
    Private ReadOnly Da As SqliteDataAdapter

    Public Sub New(query As String, conn As SqlCeConnection)
        Da = New SqliteDataAdapter(query, conn.Conn)
    End Sub

    Public Sub New(cmd As SqlCeCommand)
        Da = New SqliteDataAdapter(cmd.Cmd)
    End Sub

    Public Function Fill(dt As DataTable) As Integer
        Return Da.Fill(dt)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Da.Dispose()
    End Sub
End Class
