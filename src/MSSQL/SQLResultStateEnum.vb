' Integer outcome codes for an SQL operation, with zero meaning success.
Namespace MSSQL
Public Enum SQLResultStateEnum As Integer
    OK = 0
    UserError = 1
    SQLError = 2
    CoreError = 3
End Enum
End Namespace
