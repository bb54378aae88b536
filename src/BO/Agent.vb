' Keeps agent records in tblAgent through DB.ExecQuery and DB.FillData. Each insert, update and
' removal is stamped with CurrentUser.UserName and the local time as yyyy-MM-dd HH:mm:ss text.
' Removal is a soft delete: Delete sets FlagStatus to 0, and List returns only rows whose
' FlagStatus is 1, sorted by Name.
Namespace Ledger.BO
Public Class Agent
    Property Id As Integer
    Property Name As String
    Property Address As String

    Sub New()

    End Sub

#Region "Shared Functions"

    ''' <summary>
    ''' Inserts a row from Name and Address only; Val.Id is never written, and FlagStatus is not set
    ''' here.
    ''' </summary>
    Public Shared Sub Save(ByVal Val As Agent)
        Dim Query As String = _
            "INSERT INTO [tblAgent] ([Name], [Address], [EntryBy], [EntryDate]) " & _
            "VALUES (@name, @address, @entryBy, @entryDate)"
        Dim params As List(Of DBParram) = New List(Of DBParram)
        params.Add(New DBParram("name", Val.Name))
        params.Add(New DBParram("address", Val.Address))
        params.Add(New DBParram("entryBy", CurrentUser.UserName))
        ' The time is sent as text because DBParram.Value is a String; HH is the 24-hour clock, so
        ' 3:05 PM is written as 15:05:00.
        params.Add(New DBParram("entryDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))

        DB.ExecQuery(Query, params)
    End Sub

    Public Shared Sub Update(ByVal Val As Agent)
        Dim Query As String = _
            "UPDATE [tblAgent] SET [Name] = @name, [Address] = @address, " & _
            "[UpdateBy] = @updateBy, [UpdateDate] = @updateDate " & _
            "WHERE [Id] = @id "
        Dim params As List(Of DBParram) = New List(Of DBParram)
        params.Add(New DBParram("name", Val.Name))
        params.Add(New DBParram("address", Val.Address))
        params.Add(New DBParram("updateBy", CurrentUser.UserName))
        params.Add(New DBParram("updateDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
        ' Id selects the row; if no row matches, nothing changes, and no error is raised because
        ' the affected-row count is discarded.
        params.Add(New DBParram("id", Val.Id))

        DB.ExecQuery(Query, params)
    End Sub

    ''' <summary>
    ''' The row stays in tblAgent with its removal audit fields filled, so it no longer appears in
    ''' List.
    ''' </summary>
    Public Shared Sub Delete(Id As Integer)
        Dim Query As String = _
            "UPDATE [tblAgent] SET [FlagStatus] = 0," & vbNewLine & _
            "[RemoveBy] = @removeBy, [RemoveDate] = @removeDate WHERE [Id] = @id "
        Dim params As List(Of DBParram) = New List(Of DBParram)
        params.Add(New DBParram("removeBy", CurrentUser.UserName))
        params.Add(New DBParram("removeDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
        params.Add(New DBParram("id", Id))

        DB.ExecQuery(Query, params)
    End Sub

    ''' <summary>
    ''' The aliases become the DataTable column names, so callers must read "Entry Date" rather than
    ''' EntryDate.
    ''' </summary>
    Public Shared Function List() As DataTable
        Dim Dt As New DataTable
        Dim Query As String = "SELECT [Id], [Name], [Address]" & vbNewLine & _
            ", [EntryBy] [Entry By], [EntryDate] [Entry Date]" & vbNewLine & _
            ", [UpdateBy] [Update By], [UpdateDate] [Update Date]" & _
            " FROM [tblAgent] WHERE [FlagStatus] = 1 ORDER BY [Name] ASC"

        Dt = DB.FillData(Query)
        Return Dt
    End Function
#End Region
End Class
End Namespace
