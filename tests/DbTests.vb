Imports AplikaceSkriptu.MSSQL

Public Class DbTests
    <Fact>
    Public Sub QueriesWithAndWithoutParameters()
        ' Open signs in to master and then runs a use statement, so the tables created below live
        ' in the alfa file.
        Dim db As Db = New StandIn("alfa").Open("alfa")
        db.SQLExecNQ("create table kniha (id int, nazev text)")
        ' The third argument holds one flag per parameter, two here for @p0 and @p1; the call
        ' returns the number of affected rows.
        Assert.Equal(1, db.SQLExecNQ("insert into kniha (id, nazev) select @p0, @p1", New Object() {1, "Babička"}, New Byte() {0, 0}))
        Assert.Equal(1, db.SQLExecNQ("insert into kniha values (2, 'Krakatit')"))

        Assert.Equal("Krakatit", db.SQLGetDataTable("select nazev from kniha where id = @p0", New Object() {2}).Rows(0)(0))
        Assert.Equal(2, db.SQLGetDataTable("select * from kniha").Rows.Count)
        ' Counts come back as Long, so the expected value is written 2L; an Integer 2 would not
        ' equal it.
        Assert.Equal(2L, db.SQLExecScalar("select count(*) from kniha"))
        ' Both statements of the batch share one parameter array, and each result set lands in its
        ' own table, in statement order.
        Dim ds As DataSet = db.SQLGetDataSet("select id from kniha where nazev = @p0; select nazev from kniha", New Object() {"Babička"})
        Assert.Equal(1L, ds.Tables(0).Rows(0)(0))
        Assert.Equal(2, ds.Tables(1).Rows.Count)
        ' Only the columns come back: no rows are filled, although id 1 matches a row.
        Dim schema As DataTable = db.SQLGetDataTableSchema("select id, nazev from kniha where id = @p0", New Object() {1})
        Assert.Equal({"id", "nazev"}, schema.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Empty(schema.Rows)

        ' Nothing as the flag array leaves one value against no flags; because the counts differ,
        ' the call raises this key.
        Dim ex As JallevexException = Assert.Throws(Of JallevexException)(Function() db.SQLExecNQ("delete from kniha where id = @p0", New Object() {1}, Nothing))
        Assert.Equal("SE01052L_SQL_NQPARAM_OUTPUT_COUNT_DIFF", ex.Message)
        ' A failing query surfaces with the key as its message, not with the server's text.
        Assert.Equal("SE01050E_SQL_SCALAR_ERROR", Assert.Throws(Of JallevexException)(Function() db.SQLExecScalar("select * from nic")).Message)
        ' Worked case: the padded text is trimmed, its apostrophe doubled and N put before it; 5
        ' stays bare; the date becomes 'yyyyMMdd HH:mm:ss.fff'; True gives 1; the empty string
        ' gives null; and bytes 10 and 255 from the second array give 0x0AFF.
        Assert.Equal("N'O''Neil', 5, '20240102 03:04:05.000', 1, null, 0x0AFF", db.GetStringFormParams(New Object() {" O'Neil ", 5, #1/2/2024 3:04:05 AM#, True, ""}, New Object() {New Byte() {10, 255}}))
    End Sub

    <Fact>
    Public Sub ConnectionsAreClonedSwitchedAndClosed()
        Dim s As New StandIn("alfa")
        Dim db As Db = s.Open()
        ' A wrong password raises the server's own login error, not a keyed one.
        Dim failed As Exception = Assert.ThrowsAny(Of Exception)(Function() Db.OpenConnection(New ConnectionString(s.Address, "", "master", False, StandIn.User, "spatne"), 1))
        Assert.StartsWith("Login failed for user 'sa'.", failed.Message)
        db.DBNameInUse = "alfa"
        Assert.Equal("alfa", db.DBNameInUse)
        ' The clone opens a second session with its own Spid and starts in master, not in the
        ' database the source switched to.
        Dim clone As Db = db.CloneConnection()
        Assert.NotEqual(db.Spid, clone.Spid)
        Assert.Equal("master", clone.DBNameInUse)
        Dim ex As Exception = Nothing
        Assert.Equal(0, clone.CloseConnection(True, ex))
        Assert.Equal(ConnectionState.Closed, clone.Connection.State)
        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub TransactionsNestCommitAndRollBack()
        Dim db As Db = New StandIn("alfa").Open("alfa")
        db.SQLExecNQ("create table t (id int)")
        ' Only the outer begin takes an isolation level; each begin raises the count by one, and
        ' each TranCommit lowers it by one.
        db.TranBegin(IsolationLevel.Serializable)
        db.TranBegin()
        Assert.Equal(2, db.TranGetTranCount())
        db.TranCommit()
        Assert.Equal(1, db.TranGetTranCount())
        db.SQLExecNQ("insert into t values (1)")
        ' The rollback at level 1 ends the transaction and undoes the insert of 1, which is why
        ' the final sum is 2.
        db.TranRollback()
        Assert.Equal(0, db.TranGetTranCount())
        Assert.False(db.IsInTransaction)
        db.TranBegin()
        db.TranBegin()
        db.SQLExecNQ("insert into t values (2)")
        ' TranCommitAll closes both levels at once, and the tracked estimate drops to 0 along with
        ' the server's count.
        db.TranCommitAll()
        Assert.Equal(0, db.TranCountEstimate)
        Assert.Equal(2L, db.SQLExecScalar("select sum(id) from t"))

        ' Snapshot is refused: the begin-failed key wraps the unknown-level key, and the count
        ' stays at 0.
        Dim ex As JallevexException = Assert.Throws(Of JallevexException)(Sub() db.TranBegin(IsolationLevel.Snapshot))
        Assert.Equal("SE01083E_SQL_TRAN_BEGIN_FAILED", ex.Message)
        Assert.Equal("SE01081L_SQL_ISOLEVEL_UNKNOWN", ex.InnerException.Message)
        Assert.Equal(0, db.TranGetTranCount())
        Assert.Equal("SE01084E_SQL_TRAN_COMMIT_FAILED", Assert.Throws(Of JallevexException)(Sub() db.TranCommit()).Message)
    End Sub

    <Fact>
    Public Sub RawInsertReloadsAndRawUpdateChecksTheUpdateDate()
        Dim db As Db = New StandIn("alfa").Open("alfa")
        db.SQLExecNQ("create table osoba (rowid text, jmeno text, updatedate datetime)")
        Dim id As Guid = Guid.NewGuid()
        Dim changed As Date = #1/2/2024 3:04:05 AM#
        ' The last array names the columns read back after the insert, returned in that order; "
        ' Jan " comes back trimmed.
        Dim back As Object() = db.SQLRawInsert("osoba", {"RowID", "jmeno", "updatedate"}, {id, " Jan ", changed}, {"jmeno", "updatedate"})
        Assert.Equal(New Object() {"Jan", changed}, back)

        ' With a date, the row is updated only when its updatedate equals it: one second off
        ' matches 0 rows, and the exact value matches 1.
        Assert.Equal(0, db.SQLRawUpdate("osoba", id, changed.AddSeconds(1), {"jmeno"}, {"Pavel"}))
        Assert.Equal(1, db.SQLRawUpdate("osoba", id, changed, {"jmeno"}, {"Petr"}))
        Assert.Equal("Petr", db.SQLExecScalar("select jmeno from osoba"))
        Assert.Equal(1, db.SQLRawUpdate("osoba", id, {"jmeno"}, {"Karel"}))
        Assert.Equal("Karel", db.SQLExecScalar("select jmeno from osoba"))
    End Sub

    <Fact>
    Public Sub NullOrMismatchedArgumentsRaiseTheirKeys()
        Dim db As Db = New StandIn("alfa").Open("alfa")
        db.SQLExecNQ("create table osoba (rowid text, jmeno text)")
        Dim key = Function(act As Action) Assert.Throws(Of JallevexException)(act).Message
        Assert.Equal("SE01031L_SQL_RAW_INSERT_NULLPARAM", key(Sub() db.SQLRawInsert("osoba", Nothing, {"Jan"}, Nothing)))
        Assert.Equal("SE01032L_SQL_RAW_INSERT_DIFFPARAMCOUNT", key(Sub() db.SQLRawInsert("osoba", {"jmeno"}, {"Jan", "Eva"}, Nothing)))
        ' Reading a column back fails with this key here, where RowID is not among the inserted
        ' columns; the same read-back works when RowID is included, as in the raw insert test.
        Assert.Equal("SE01033L_SQL_RAW_INSERT_RELOADCOUNT", key(Sub() db.SQLRawInsert("osoba", {"jmeno"}, {"Jan"}, {"jmeno"})))
        ' SqlClient can't map an unsigned value, and that error reaches the caller.
        Assert.IsType(Of ArgumentException)(Record.Exception(Sub() db.SQLRawInsert("osoba", {"jmeno"}, {5UI}, Nothing)))
        Assert.Equal("SE01021L_SQL_RAW_UPDATE_NULLPARAM", key(Sub() db.SQLRawUpdate("osoba", Guid.Empty, {"jmeno"}, Nothing)))
        Assert.Equal("SE01022L_SQL_RAW_UPDATE_DIFFPARAMCOUNT", key(Sub() db.SQLRawUpdate("osoba", Guid.Empty, Date.Now, {"jmeno"}, {})))
    End Sub

    <Fact>
    Public Sub EventsAreLoggedIntoSystemLog()
        Dim s As New StandIn("alfa", "beta")
        Dim db As Db = s.Open("alfa")
        db.SQLExecNQ("create table SystemLog (Type int, EventId int, UserId int, Message text)")
        Assert.True(db.WriteInfo(7, "start"))
        Assert.True(db.WriteWarning(8, "SE01051E_SQL_NQ_ERROR", Nothing))
        Assert.True(db.WriteEvent(New JallevexException("SE01050E_SQL_SCALAR_ERROR")))
        Dim rows As String() = db.SQLGetDataTable("select Type, EventId, UserId, Message from SystemLog").Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' Info is type 0, the warning is type 1 with its key replaced by the key's text, and the
        ' exception is type 2 with event id 1050 taken from its key; every row gets UserId 1.
        Assert.Equal({"0|7|1|start", "1|8|1|Provedení příkazu SQL selhalo.", "2|1050|1|Dotaz na jednu hodnotu selhal."}, rows)
        ' A clone logs under the same user.
        Dim clone As Db = db.CloneConnection()
        ' The clone starts in master, so it is switched before its row can reach alfa's SystemLog.
        clone.DBNameInUse = "alfa"
        Assert.True(clone.WriteInfo(9, "klon"))
        Assert.Equal("0|9|1|klon", String.Join("|", db.SQLGetDataTable("select * from SystemLog where EventId = 9").Rows(0).ItemArray))
        ' Logging never throws: a database without SystemLog answers False.
        Assert.False(s.Open("beta").WriteSystemLog(ExceptionTypeEnum.Info, 1, "x"))
    End Sub
End Class
