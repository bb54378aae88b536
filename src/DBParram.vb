' Holds one named query parameter for DB. The name is forced to start with "@", the value is
' stored as trimmed text, and NULL tells ExecQuery to send DBNull instead. The constructor assigns
' through the setters, so their rules apply, while IsNull is stored directly.
Namespace Ledger
Public Class DBParram

    Public Property ParamName As String
        Set(ByVal value As String)
            ' "name" becomes "@name", and a name that already contains "@" anywhere is kept as it
            ' is; a Nothing name throws here.
            If Not value.Contains("@") Then value = "@" & value
            _ParamName = value
        End Set
        Get
            Return _ParamName
        End Get
    End Property
    Private _ParamName As String

    Public Property Value As String
        Set(ByVal value As String)
            ' After it is set, Value is never Nothing: Nothing becomes "", and " Main St " is
            ' stored as "Main St".
            If IsNothing(value) Then
                value = ""
                _Value = value
            Else
                value = value.Trim
                _Value = value
            End If
        End Set
        Get
            Return _Value
        End Get
    End Property
    Private _Value As String

    Public Property NULL As Boolean
        Set(ByVal value As Boolean)
            _IsNull = value
        End Set
        Get
            Return _IsNull
        End Get
    End Property
    Private _IsNull As Boolean

    Public Sub New()

    End Sub
    Public Sub New(Param As String, Val As String, Optional IsNull As Boolean = False)
        Me.ParamName = Param
        Me.Value = Val
        _IsNull = IsNull
    End Sub
End Class
End Namespace
