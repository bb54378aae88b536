Namespace Ledger.BO
Public Class Ledger
    'Properties
    Public Property Id As Integer
    Public Property Name As String
    Public Property Province As String
    Public Property Town As String
    Public Property Barangay As String
    Public Property Street As String
    Public Property Landmark As String
    Public Property Unit As String
    Public Property Price As Double
    Public Property PaymentType As String
    Public Property DueDate As String
    Public Property CCANumber As String
    Public Property ContactNumber As String
    Public Property AgentId As Integer


    ''' <summary>
    ''' Returns every ledger row with its agent's name attached. The LEFT JOIN keeps ledger rows
    ''' whose AgentId matches no row in tblAgent; for those rows the Agent column is empty (DBNull).
    ''' Several columns are aliased to readable headers such as "Due Date" and "Entry By", so code
    ''' that reads this table by column name must use the aliases.
    ''' </summary>
    Public Shared Function List() As DataTable
        Dim rtn As New DataTable
        Dim SQL As String = "SELECT " & _
                            "[A].[Id], [A].[Name], [A].[ContactNumber] [Contact], [A].[Province], [A].[Town], " & _
                            "[A].[Barangay], [A].[Street], [A].[Landmark], [A].[Unit], [A].[Price], " & _
                            "[A].[PaymentType], [A].[DueDate] [Due Date], [A].[CCANumber] [CCA], [A].[AgentId], " & _
                            "[B].[Name] [Agent], [A].[EntryBy] [Entry By], [A].[EntryDate] [Entry Date]" & _
                            " FROM [tblLedger] [A]" & _
                            " LEFT JOIN [tblAgent] [B] ON [B].[Id] = [A].[AgentId]"

        rtn = DB.FillData(SQL)
        Return rtn
    End Function

    ''' <summary>
    ''' Inserts the object as a new tblLedger row. Id is not part of the insert, and the object's Id
    ''' is left unchanged afterwards.
    ''' </summary>
    Public Shared Sub Save(ByVal Val As Ledger)
        Dim SQL As String = "INSERT INTO [tblLedger] " & _
                             "([Name], [Province], [Town], [Barangay], [Street], " & _
                             "[Landmark], [Unit], [Price], [PaymentType], [DueDate], " & _
                             "[CCANumber], [ContactNumber], [AgentId], [EntryBy], [EntryDate])" & _
                            " VALUES (@Name, @Province, @Town, @Barangay, @Street, @Landmark, " & _
                            "@Unit, @Price, @PaymentType, @DueDate, @CCANumber, @ContactNumber, @AgentId, " & _
                            "@EntryBy, @EntryDate)"
        ' Each parameter name is its SQL placeholder without the leading @.
        Dim Prm As New List(Of DBParram)
        Prm.Add(New DBParram("Name", Val.Name, False))
        Prm.Add(New DBParram("Province", Val.Province, False))
        Prm.Add(New DBParram("Town", Val.Town, False))
        Prm.Add(New DBParram("Barangay", Val.Barangay, False))
        Prm.Add(New DBParram("Street", Val.Street, False))
        Prm.Add(New DBParram("Landmark", Val.Landmark, False))
        Prm.Add(New DBParram("Unit", Val.Unit, False))
        ' CStr formats the Double with the current culture, so the text sent for a value such as
        ' 1500.5 depends on the machine's regional settings.
        Prm.Add(New DBParram("Price", CStr(Val.Price), False))
        Prm.Add(New DBParram("PaymentType", Val.PaymentType, False))
        ' The third argument is True only here, and only when DueDate is "" or Nothing, because
        ' VB's string = treats Nothing as equal to "".
        Prm.Add(New DBParram("DueDate", Val.DueDate, Val.DueDate = ""))
        Prm.Add(New DBParram("CCANumber", Val.CCANumber, False))
        Prm.Add(New DBParram("ContactNumber", Val.ContactNumber, False))
        Prm.Add(New DBParram("AgentId", CStr(Val.AgentId), False))
        ' The current user must be set before Save is called, because EntryBy is read from it.
        Prm.Add(New DBParram("EntryBy", General.CurrentUser.UserName, False))
        ' The fixed pattern uses a 24-hour clock, so 3 PM is written as 15.
        Prm.Add(New DBParram("EntryDate", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), False))

        DB.ExecQuery(SQL, Prm)
    End Sub

End Class
End Namespace
