''' <summary>
''' Read-only server, database and login settings that a database connection can be built from.
''' </summary>
Public Interface IServerDbConfig
    ReadOnly Property DbServer As String
    ReadOnly Property DbWinAuth As Boolean
    ReadOnly Property DbUser As String
    ReadOnly Property DbPwd As String
    ReadOnly Property DbDatabase As String
End Interface
