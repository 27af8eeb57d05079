Imports AplikaceSkriptu.MSSQL
Imports SqlServerStub

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in of stubs/ on a free loopback port, over a new temporary data folder
''' that holds an empty database for each name given.
''' </summary>
Friend Class StandIn
    Public Const User As String = "sa"
    Public Const Password As String = "heslo"
    Public ReadOnly Folder As String = NewFolder()
    Public ReadOnly Server As TdsServer

    Public Sub New(ParamArray databases As String())
        For Each name As String In databases
            File.WriteAllBytes(Path.Combine(Folder, name & ".db"), New Byte() {})
        Next
        Server = New TdsServer(Folder, 0, User, Password)
        Server.Start()
    End Sub

    Public ReadOnly Property Address As String
        Get
            Return "127.0.0.1," & Server.Port
        End Get
    End Property

    ''' <summary>Signs in as Form1 does, then uses the database as "Dále >>" does.</summary>
    Public Function Open(Optional database As String = Nothing) As Db
        Dim db As Db = Db.OpenConnection(New ConnectionString(Address, "", "master", False, User, Password), 1)
        If database IsNot Nothing Then db.SQLExecNQ("use [" & database & "]")
        Return db
    End Function

    Public Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class
