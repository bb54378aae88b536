Namespace Ledger.UI.Agent
Public Class frmAdd

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        ' Fields are checked in order, so only the first empty field is reported and focused. A
        ' value made only of spaces passes this check.
        If txtName.Text = "" Then
            MessageBox.Show("Required Name!", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtName.Focus()
            Exit Sub
        ElseIf txtAddress.Text = "" Then
            MessageBox.Show("Required Address!", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtAddress.Focus()
            Exit Sub
        End If
        ' The record is saved only on Yes. Setting DialogResult to OK afterwards closes the form
        ' when it was opened with ShowDialog.
        If MessageBox.Show("Save record?", "Info", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Dim Val As New BO.Agent
            Val.Name = txtName.Text
            Val.Address = txtAddress.Text
            BO.Agent.Save(Val)
            MessageBox.Show("Saved!", "Info", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' Closing without setting DialogResult makes ShowDialog return Cancel to the caller.
        Me.Close()
    End Sub
End Class
End Namespace
