<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Namespace Ledger
''' <summary>
''' Each test gets a fresh database made from Schema.sql at DATA\DB.sdf under the test host's
''' StartupPath, where DB.vb looks, and the user "tester".
''' </summary>
Public MustInherit Class DbTest
    Implements IDisposable
    Private ReadOnly Dir As String = Path.Combine(Application.StartupPath, "DATA")

    Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllBytes(Path.Combine(Dir, "DB.sdf"), New Byte() {})
        DB.ExecQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
        General.CurrentUser.UserName = "tester"
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' Runs act, answering each message box it shows with Yes; returns their captions.
    ''' </summary>
    Shared Function Answer(act As Action) As List(Of String)
        Dim captions As New List(Of String)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of Form).Where(Function(x) x.Modal AndAlso x.DialogResult = DialogResult.None).ToList()
                                       captions.Add(f.Text)
                                       f.DialogResult = DialogResult.Yes
                                   Next
                               End Sub
            t.Start()
            act()
        End Using
        Return captions
    End Function

    Shared Function Column(dt As DataTable, name As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString).ToArray()
    End Function
End Class
End Namespace
