Namespace Ledger
Public Class frmMenu
    Inherits Form
    ''' <summary>
    ''' The client area set in New is 149x56, which leaves a 12-pixel margin around this 125x32
    ''' button (12+125+12, 12+32+12).
    ''' </summary>
    Private WithEvents btnNewAgent As New Button With {.Text = "New Agent", .Location = New Point(12, 12), .Size = New Size(125, 32)}

    Sub New()
        Me.Controls.Add(btnNewAgent)
        Me.ClientSize = New Size(149, 56)
        Me.Text = "Menu"
    End Sub

    Private Sub btnNewAgent_Click(sender As System.Object, e As System.EventArgs) Handles btnNewAgent.Click
        ' Using disposes the add-agent form once its modal dialog closes, whatever result it
        ' returns.
        Using frm As New UI.Agent.frmAdd
            frm.ShowDialog()
        End Using
    End Sub
End Class
End Namespace
