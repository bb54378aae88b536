' Holds CurrentUser, whose UserName is written into Agent's audit columns.
Namespace Ledger
Module General
    Public CurrentUser As New BO.User
End Module
End Namespace
