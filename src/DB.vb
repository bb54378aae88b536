' Each call opens a new SQL Server Compact connection to DATA\DB.sdf under the startup folder and
' closes it when the call ends, so no connection is shared between calls. The FillData overloads
' return rows in a DataTable named "x", and the ExecQuery overloads run statements without
' returning rows. Parameters arrive as DBParram lists whose names already start with "@".
Imports System.Data.SqlServerCe
Namespace Ledger
Public Class DB

    ''' <summary>
    ''' The connection string is built once, the first time DB is used, from
    ''' Application.StartupPath.
    ''' </summary>
    Private Shared StrCon As String = "Data Source='" & System.Windows.Forms.Application.StartupPath & "\DATA\DB.sdf';"

    Public Shared Function FillData(Query As String) As DataTable
        Dim DT As New DataTable("x")
        Using Connection As New SqlCeConnection(StrCon)
            Connection.Open()
            Using da As SqlCeDataAdapter = New SqlCeDataAdapter(Query, Connection)
                da.Fill(DT)
                da.Dispose()
            End Using
            Connection.Dispose()
        End Using
        Return (DT)
    End Function

    ''' <summary>
    ''' Unlike ExecQuery, this overload ignores DBParram.NULL and always passes Value as it is.
    ''' </summary>
    Public Shared Function FillData(ByVal Query As String, Value As List(Of DBParram)) As DataTable
        Dim DT As New DataTable("x")
        Using Connection As New SqlCeConnection(StrCon)
            Connection.Open()
            Dim cmd As New SqlCeCommand(Query, Connection)
            For Each val As DBParram In Value
                cmd.Parameters.AddWithValue(val.ParamName, val.Value)
            Next
            Using da As New SqlCeDataAdapter(cmd)
                da.Fill(DT)
                da.Dispose()
            End Using
            cmd.Dispose()
            Connection.Dispose()
        End Using
        Return (DT)
    End Function

    Public Shared Sub ExecQuery(ByVal Query As String)
        Using Connection As New SqlCeConnection(StrCon)
            Connection.Open()
            Using cmd As New SqlCeCommand(Query, Connection)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End Using
            Connection.Dispose()
        End Using
    End Sub

    Public Shared Sub ExecQuery(ByVal Query As String, Value As List(Of DBParram))
        Using Connection As New SqlCeConnection(StrCon)
            Connection.Open()
            Using cmd As New SqlCeCommand(Query, Connection)
                For Each val As DBParram In Value
                    ' When NULL is set, DBNull is sent so the column gets SQL NULL; otherwise the
                    ' trimmed string is sent, which is "" when the value was Nothing.
                    cmd.Parameters.AddWithValue(val.ParamName, If(val.NULL = False, val.Value, DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            End Using
            Connection.Dispose()
        End Using
    End Sub
End Class
End Namespace
