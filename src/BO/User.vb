Namespace Ledger.BO
Public Class User
    Public Property Id As Integer
    Public Property UserName As String
    Public Property Password As String
    Public Property Name As String
    Public Property UserType As String
    Public Property EntryDate As Date
    Public Property EntryBy As String

#Region "Functions"

    Public Shared Function GetUsers() As DataTable
        Dim Val As New DataTable("DT")
        Dim SQL As String = ""
        SQL = "SELECT * FROM [tblUser] ORDER BY [Name] ASC "
        Val = DB.FillData(SQL)
        Return Val
    End Function

    Public Shared Sub Save(ByVal Val As User)
        Dim SQL As String = ""
        SQL = "INSERT INTO [tblUser] (Username, Password, Name, UserType, EntryBy, EntryDate) Values ("
        SQL &= "@Username, "
        SQL &= vbCrLf & "@Password, "
        SQL &= vbCrLf & "@Name, "
        SQL &= vbCrLf & "@UserType, "
        SQL &= vbCrLf & "@EntryBy, "
        SQL &= vbCrLf & "@EntryDate)"
        Dim Prm As New List(Of DBParram)
        Prm.Add(New DBParram("Username", Val.UserName, False))
        Prm.Add(New DBParram("Password", Val.Password, False))
        Prm.Add(New DBParram("Name", Val.Name, False))
        Prm.Add(New DBParram("UserType", Val.UserType, False))
        Prm.Add(New DBParram("EntryBy", Val.EntryBy, False))
        Prm.Add(New DBParram("EntryDate", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), False))
        DB.ExecQuery(SQL, Prm)
    End Sub

    Public Shared Function GetInfo(ByVal UserName As String, ByVal Password As String) As User
        Dim Rtn As New User
        Dim SQL As String = "SELECT * FROM [tblUser] WHERE [Username] = @username AND [Password] = @password "

        Dim Prm = New List(Of DBParram) From _
            {
                New DBParram("username", UserName, False),
                New DBParram("password", Password, False)
            }

        Dim dt As DataTable = DB.FillData(SQL, Prm)
        For Each row As DataRow In dt.Rows
            Rtn.Id = CInt(row("Id").ToString)
            Rtn.UserName = row("Username").ToString
            Rtn.Name = row("Name").ToString
            Rtn.UserType = row("UserType").ToString
        Next
        Return Rtn
    End Function

#End Region

End Class
End Namespace
