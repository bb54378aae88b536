' Shared WinForms helpers. FileExist shows an error box and requests shutdown when a file is
' absent. Loading shows or closes UI.frmLoading, and FormDispose closes the first open form of a
' given type.
Imports System.IO
Imports System.Windows.Forms
Namespace Ledger
Public Class Funcs

    Public Shared Function FileExist(ByVal FileName As String) As Boolean
        If Not IO.File.Exists(FileName) Then
            MessageBox.Show("File missing!" & vbNewLine & vbNewLine & FileName, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Exit only requests shutdown and returns, so False still reaches the caller, which
            ' must stop on its own.
            Application.Exit()
            Return False
        End If
        Return True
    End Function
    Public Shared Sub Loading(ByVal type As LoadingType)
        ' Pending window messages are processed before and after a 50 ms pause, so the show or
        ' close can paint before the caller continues.
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(50)
        If type = LoadingType.Finish Then
            UI.frmLoading.Close()
        Else
            UI.frmLoading.Show()
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Shared Function FormDispose(ByVal frm As Type) As Boolean
        For Each openform As Form In Application.OpenForms.OfType(Of Form)
            If openform.GetType = frm Then
                openform.Close()
                openform.Dispose()
                ' Stops right after one form is closed, so the loop never continues over OpenForms
                ' after it has changed.
                Exit For
            End If
        Next
        ' True means another form of that type is still open; False means none remain.
        Return Application.OpenForms.Cast(Of Form)().Any(Function(openform) openform.GetType() = frm)
    End Function

End Class
End Namespace
