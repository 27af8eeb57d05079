''' <summary>
''' Tests Script against a StandIn database. ReadScript splits a file into statements at lines that
''' hold only GO in any case. ApplyScript runs each part through RuntimeProps.db and returns how
''' many parts succeeded, noting each failing part by number in info, or "OK" when none fails.
''' </summary>
Public Class ScriptTests
    <Fact>
    Public Sub ScriptIsSplitAtGoInAnyCaseButNotAtGoto()
        Dim file As String = Path.Combine(StandIn.NewFolder(), "s.sql")
        ' GOTO inside a statement does not split it, and the empty part between Go and GO is
        ' dropped.
        IO.File.WriteAllText(file, "select 1" & vbCrLf & "go" & vbCrLf & "select 'GOTO'" & vbCrLf & "Go" & vbCrLf & vbCrLf & "GO" & vbCrLf & "select 2" & vbCrLf & "GO")
        Assert.Equal({"select 1", "select 'GOTO'", "select 2"}, Script.ReadScript(file))
    End Sub

    <Fact>
    Public Sub AppliedScriptRunsEveryPartAndReportsTheFailedOnes()
        Dim s As New StandIn("alfa")
        RuntimeProps.db = s.Open("alfa")
        Dim dir As String = StandIn.NewFolder()
        File.WriteAllText(Path.Combine(dir, "1.sql"), "create table kniha (id int)" & vbCrLf & "GO" & vbCrLf & "insert into nic values (1)" & vbCrLf & "GO" & vbCrLf & "insert into kniha values (2)")
        File.WriteAllText(Path.Combine(dir, "2.sql"), "insert into kniha values (3)" & vbCrLf & "GO")

        Dim info As String = ""
        ' Three parts with the second failing, so 2 comes back: the run goes on past the failure.
        Assert.Equal(2, Script.ApplyScript(Path.Combine(dir, "1.sql"), info))
        ' Mono's SqlException repeats the server's message on a line of its own.
        Assert.StartsWith("Part 2 - no such table: nic", info)
        Assert.Single(info.Split(ControlChars.Lf).Where(Function(l) l.StartsWith("Part ")))
        info = ""
        Assert.Equal(1, Script.ApplyScript(Path.Combine(dir, "2.sql"), info))
        Assert.Equal("OK", info)
        ' Both good parts reached the database file itself.
        Assert.Equal(New Long() {2, 3}, s.Open("alfa").SQLGetDataTable("select id from kniha order by id").Rows.Cast(Of DataRow)().Select(Function(r) CLng(r(0))))
    End Sub
End Class
