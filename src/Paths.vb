Namespace Ledger
Public Class Paths
    ''' <summary>
    ''' The trailing backslash lets callers append a file name directly.
    ''' </summary>
    Public Shared ReadOnly Users As String = Application.StartupPath & "\DATA\Users\"
End Class
End Namespace
