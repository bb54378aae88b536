Namespace Ledger.UI
Public Class frmLoading
    Inherits Form

    ''' <summary>
    ''' Built entirely in code: a borderless 200x60 box centred on screen, filled by one centred
    ''' label.
    ''' </summary>
    Sub New()
        Me.Controls.Add(New Label With {.Text = "Loading...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        Me.ClientSize = New Size(200, 60)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
    End Sub
End Class
End Namespace
