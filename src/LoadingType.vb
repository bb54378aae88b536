Namespace Ledger
''' <summary>
''' Tells Funcs.Loading whether to show or close the loading form.
''' </summary>
Public Enum LoadingType
    Start
    Finish
End Enum
End Namespace
