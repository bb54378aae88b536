Namespace Ledger
Public Class FormTests
    Inherits DbTest

    <Fact>
    Sub NewAgentRefusesEmptyNameThenSaves()
        Using frm As New UI.Agent.frmAdd
            frm.Show()
            ' An empty name raises exactly one box captioned Warning, and nothing reaches
            ' tblAgent.
            Assert.Equal({"Warning"}, Answer(AddressOf frm.btnSave.PerformClick))
            Assert.Equal(0, DB.FillData("SELECT * FROM [tblAgent]").Rows.Count)
            frm.txtName.Text = "ACME"
            frm.txtAddress.Text = "MAIN ST"
            ' A valid save raises two Info boxes, both answered Yes by Answer.
            Assert.Equal({"Info", "Info"}, Answer(AddressOf frm.btnSave.PerformClick))
        End Using
        Dim row = DB.FillData("SELECT * FROM [tblAgent]").Rows.Cast(Of DataRow).Single()
        ' Save stamps FlagStatus 1 and the current user as EntryBy; ToString lets every field
        ' compare as text.
        Assert.Equal({"ACME", "MAIN ST", "1", "tester"}, {row("Name"), row("Address"), row("FlagStatus"), row("EntryBy")}.Select(Function(v) v.ToString))
        ' EntryDate must fall within a minute of now, so it is set when the row is saved.
        Assert.True(Date.Now - Date.Parse(row("EntryDate").ToString) < TimeSpan.FromMinutes(1))
    End Sub
End Class

Public Class FuncsTests
    ''' <summary>
    ''' DbTest reads Schema.sql from this folder, so it serves as a file known to exist.
    ''' </summary>
    Private ReadOnly Existing As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")

    <Fact>
    Sub FileExistWarnsAndExitsOnAMissingFile()
        Dim open As New UI.frmLoading
        open.Show()
        Dim result As Boolean = True
        ' A missing path shows one Error box and returns False, and the loading form shown above
        ' is no longer visible afterwards.
        Assert.Equal({"Error"}, DbTest.Answer(Sub() result = Funcs.FileExist(Existing & ".missing")))
        Assert.False(result)
        Assert.False(open.Visible)
        Assert.True(Funcs.FileExist(Existing))
    End Sub

    <Fact>
    Sub LoadingShowsThenClosesTheLoadingForm()
        ' Start leaves exactly one visible loading form, and Finish leaves none open.
        Funcs.Loading(LoadingType.Start)
        Assert.True(Application.OpenForms.OfType(Of UI.frmLoading).Single().Visible)
        Funcs.Loading(LoadingType.Finish)
        Assert.Empty(Application.OpenForms.OfType(Of UI.frmLoading))
    End Sub

    <Fact>
    Sub FormDisposeClosesOnlyTheFirstOfThatType()
        Dim first As New UI.frmLoading, second As New UI.frmLoading
        first.Show()
        second.Show()
        ' After the first call only the first form is shown to be disposed; the second call
        ' returns False, and by then the second form is disposed too.
        Assert.True(Funcs.FormDispose(GetType(UI.frmLoading)))
        Assert.True(first.IsDisposed)
        Assert.False(Funcs.FormDispose(GetType(UI.frmLoading)))
        Assert.True(second.IsDisposed)
    End Sub
End Class
End Namespace
