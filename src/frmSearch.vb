Public Class frmSearch
    Inherits Form
    Public Sub New(ByVal l As String)
    End Sub
    Public BusDate, TableName, ModuleCode, AuthCode, CMDTYPE, IsLocalSearch, BranchId, TellerId, LinkValue, IsLookup, AuthString As String
    Public SearchOnInit, SearchByTransact As Boolean
    Public ReturnValue, RefValue, FULLDATA, KeyColumn As String
End Class
