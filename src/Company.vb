' Reads and writes the company name in tblCompany. Name returns the Name of the last row read, or
' "COMPANY NAME" when the table has no rows.
Namespace Ledger
Public Class Company
    Public Shared Function Name() As String
        Dim DT As DataTable
        Dim Output As String = "COMPANY NAME"

        Dim Query As String = "SELECT * FROM [tblCompany]"
        DT = DB.FillData(Query)
        For Each r As DataRow In DT.Rows
            Output = r("Name").ToString
        Next

        Return Output
    End Function

    Public Shared Sub Update(Val As String)
        Dim params As List(Of DBParram) = New List(Of DBParram)
        params.Add(New DBParram("VAL", Val))

        ' There is no WHERE clause, so every row in tblCompany gets the new name.
        Dim Query As String = _
            "UPDATE [tblCompany] SET [Name] = @VAL "

        DB.ExecQuery(Query, params)
    End Sub
End Class
End Namespace
