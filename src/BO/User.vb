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

    ''' <summary>
    ''' Selects every column, including the stored salt:hash password, with rows sorted by Name.
    ''' </summary>
    Public Shared Function GetUsers() As DataTable
        Dim Val As New DataTable("DT")
        Dim SQL As String = ""
        SQL = "SELECT * FROM [tblUser] ORDER BY [Name] ASC "
        Val = DB.FillData(SQL)
        Return Val
    End Function

    ''' <summary>
    ''' HashPassword draws a new salt on each call, so saving the same password twice stores two
    ''' different strings.
    ''' </summary>
    Public Shared Sub Save(ByVal Val As User)
        Dim SQL As String = ""
        ' The vbCrLf breaks that follow only lay out the SQL text; they do not change the
        ' statement.
        SQL = "INSERT INTO [tblUser] (Username, Password, Name, UserType, EntryBy, EntryDate) Values ("
        SQL &= "@Username, "
        SQL &= vbCrLf & "@Password, "
        SQL &= vbCrLf & "@Name, "
        SQL &= vbCrLf & "@UserType, "
        SQL &= vbCrLf & "@EntryBy, "
        SQL &= vbCrLf & "@EntryDate)"
        Dim Prm As New List(Of DBParram)
        Prm.Add(New DBParram("Username", Val.UserName, False))
        Prm.Add(New DBParram("Password", HashPassword(Val.Password), False))
        Prm.Add(New DBParram("Name", Val.Name, False))
        Prm.Add(New DBParram("UserType", Val.UserType, False))
        Prm.Add(New DBParram("EntryBy", Val.EntryBy, False))
        Prm.Add(New DBParram("EntryDate", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), False))
        DB.ExecQuery(SQL, Prm)
    End Sub

    ''' <summary>
    ''' Looks up rows by username, then checks the password by re-hashing it with each row's stored
    ''' salt. If no row matches, the User that comes back is still new, with Id 0 and empty fields.
    ''' </summary>
    Public Shared Function GetInfo(ByVal UserName As String, ByVal Password As String) As User
        Dim Rtn As New User
        Dim SQL As String = "SELECT * FROM [tblUser] WHERE [Username] = @username "

        Dim Prm = New List(Of DBParram) From _
            {
                New DBParram("username", UserName, False)
            }

        Dim dt As DataTable = DB.FillData(SQL, Prm)
        For Each row As DataRow In dt.Rows
            ' The stored value is "salt:hash". Base64 never contains ':', so element 0 of the
            ' split is the salt. If that part is not valid Base64, FromBase64String throws.
            Dim Stored As String = row("Password").ToString
            ' HashPassword returns the salt prefix as well, so the whole "salt:hash" string can be
            ' compared. When more than one row matches, the last one fills Rtn.
            If HashPassword(Password, Convert.FromBase64String(Stored.Split(":"c)(0))) <> Stored Then Continue For
            Rtn.Id = CInt(row("Id").ToString)
            Rtn.UserName = row("Username").ToString
            Rtn.Name = row("Name").ToString
            Rtn.UserType = row("UserType").ToString
        Next
        Return Rtn
    End Function

    ' A password is kept as "salt:hash" in Base64: PBKDF2 with SHA-256 over the password and a
    ' random salt of its own, so the table holds no password that can be read back.
    Private Shared Function HashPassword(ByVal Password As String, Optional ByVal Salt As Byte() = Nothing) As String
        If Salt Is Nothing Then
            ' New Byte(15) has 16 elements, indexed 0 to 15.
            Salt = New Byte(15) {}
            Security.Cryptography.RandomNumberGenerator.Create().GetBytes(Salt)
        End If
        Using Kdf As New Security.Cryptography.Rfc2898DeriveBytes(Password, Salt, 100000, Security.Cryptography.HashAlgorithmName.SHA256)
            ' A 16-byte salt gives 24 Base64 characters and 32 hash bytes give 44, so the stored
            ' string is 69 characters long.
            Return Convert.ToBase64String(Salt) & ":" & Convert.ToBase64String(Kdf.GetBytes(32))
        End Using
    End Function

#End Region

End Class
End Namespace
