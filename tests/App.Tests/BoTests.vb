Namespace Ledger
''' <summary>
''' Inherits DbTest, so every test below runs against an emptied database as "tester".
''' </summary>
Public Class BoTests
    Inherits DbTest

    <Fact>
    Sub AgentListUpdateAndSoftDelete()
        BO.Agent.Save(New BO.Agent With {.Name = "B", .Address = "X"})
        BO.Agent.Save(New BO.Agent With {.Name = "A", .Address = "Y"})
        Dim list = BO.Agent.List()
        Assert.Equal({"Id", "Name", "Address", "Entry By", "Entry Date", "Update By", "Update Date"}, list.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' B was saved before A, so this order shows that List sorts by Name and not by insertion.
        Assert.Equal({"A", "B"}, Column(list, "Name"))
        Assert.Equal({"tester", "tester"}, Column(list, "Entry By"))

        ' After the sort, Rows(1) is B; Update rewrites both its name and its address by Id.
        BO.Agent.Update(New BO.Agent With {.Id = CInt(list.Rows(1)("Id")), .Name = "C", .Address = "Z"})
        list = BO.Agent.List()
        Assert.Equal({"A", "C"}, Column(list, "Name"))
        ' A was never updated, so its Update By reads as empty; ToString turns a null and a blank
        ' alike into "".
        Assert.Equal({"", "tester"}, Column(list, "Update By"))

        BO.Agent.Delete(CInt(list.Rows(0)("Id")))
        Assert.Equal({"C"}, Column(BO.Agent.List(), "Name"))
        ' Delete is soft: List leaves the row out, but it stays in the table with FlagStatus 0 and
        ' a RemoveBy and RemoveDate filled in.
        Dim removed = DB.FillData("SELECT * FROM [tblAgent] WHERE [FlagStatus] = 0").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"A", "tester"}, {removed("Name").ToString, removed("RemoveBy").ToString})
        Assert.NotEqual("", removed("RemoveDate").ToString)
    End Sub

    <Fact>
    Sub LedgerSaveStoresAnEmptyDueDateAsNullAndListNamesTheAgent()
        BO.Agent.Save(New BO.Agent With {.Name = "AGENT", .Address = "X"})
        ' The empty DueDate string is checked below to come back as DBNull, not as an empty
        ' string.
        BO.Ledger.Save(New BO.Ledger With {.Name = "CLIENT", .Price = 12.5, .DueDate = "", .AgentId = CInt(BO.Agent.List().Rows(0)("Id"))})
        Dim row = BO.Ledger.List().Rows.Cast(Of DataRow).Single()
        ' List shows the joined agent's name under Agent, and 12.5 comes back unchanged.
        Assert.Equal({"CLIENT", "12.5", "AGENT", "tester"}, {row("Name").ToString, row("Price").ToString, row("Agent").ToString, row("Entry By").ToString})
        Assert.Equal(DBNull.Value, row("Due Date"))
    End Sub

    <Fact>
    Sub UserSaveListAndLogin()
        BO.User.Save(New BO.User With {.UserName = "zed", .Password = "pw", .Name = "Zed", .UserType = "Admin"})
        BO.User.Save(New BO.User With {.UserName = "amy", .Password = "pw", .Name = "Amy", .UserType = "User"})
        ' Zed was saved first, so seeing Amy first shows GetUsers orders by Name.
        Assert.Equal({"Amy", "Zed"}, Column(BO.User.GetUsers(), "Name"))
        ' The same password is kept as two different salted hashes, never as itself.
        Dim stored = Column(BO.User.GetUsers(), "Password")
        Assert.DoesNotContain("pw", stored)
        Assert.NotEqual(stored(0), stored(1))
        Dim u = BO.User.GetInfo("zed", "pw")
        Assert.Equal({"zed", "Zed", "Admin"}, {u.UserName, u.Name, u.UserType})
        Assert.NotEqual(0, u.Id)
        ' A wrong password returns a User with Id 0 and no UserName, not Nothing or an exception.
        u = BO.User.GetInfo("zed", "wrong")
        Assert.Equal(0, u.Id)
        Assert.Null(u.UserName)
    End Sub

    <Fact>
    Sub CompanyNameAndUpdate()
        Assert.Equal("COMPANY NAME", Company.Name())
        Company.Update("ACME")
        Assert.Equal("ACME", Company.Name())
        ' With no row left, Name falls back to the default text instead of failing.
        DB.ExecQuery("DELETE FROM [tblCompany]")
        Assert.Equal("COMPANY NAME", Company.Name())
    End Sub
End Class

Public Class RuleTests
    <Fact>
    Sub DBParramPrefixesAtOnceAndTrimsValues()
        ' The @ prefix is added only when missing; values are trimmed, and Nothing becomes an
        ' empty string.
        Assert.Equal({"@id", "@id"}, {New DBParram("id", "").ParamName, New DBParram("@id", "").ParamName})
        Assert.Equal({"Acme", ""}, {New DBParram("n", " Acme ").Value, New DBParram("n", Nothing).Value})
    End Sub
End Class
End Namespace
