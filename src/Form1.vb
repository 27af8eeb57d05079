''' <summary>
''' Lets the user log on to a SQL Server through its master database, pick one user database and a
''' script folder, and records these choices in RuntimeProps before closing with an OK result.
''' Logging in locks the credential fields and re-enables them only on failure. On success, the
''' system databases are dropped from the list. When chckWhichDB is checked, only databases with a
''' user table named smlouvyprodukt are kept. OK is enabled only when at least one database remains,
''' so btnOK_Click can rely on RuntimeProps.db being set.
''' </summary>
Public Class Form1
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Dim connString As ConnectionString
        Dim db As MSSQL.Db = Nothing
        Dim dbName As String
        Dim dtDbs As DataTable
        Dim ex As Exception = Nothing
        Dim rowsToDelete As New List(Of DataRow)

        ' The credential inputs stay locked after a successful connection, so the login cannot be
        ' repeated with other values.
        txtServer.Enabled = False
        txtPwd.Enabled = False
        txtUser.Enabled = False
        chckWinAuth.Enabled = False
        btnLogin.Enabled = False

        Try
            connString = New ConnectionString(txtServer.Text, "", "master", chckWinAuth.Checked, txtUser.Text, txtPwd.Text)
            db = MSSQL.Db.OpenConnection(connString, 1)
        Catch ex
        End Try

        ' Catch ex binds the exception to the variable declared above, so a non-Nothing ex is the
        ' only failure signal.
        If Not ex Is Nothing Then
            MsgBox(ex.Message)

            txtServer.Enabled = True
            txtPwd.Enabled = True
            txtUser.Enabled = True
            chckWinAuth.Enabled = True
            btnLogin.Enabled = True
        Else
            txtFolder.Enabled = True
            cboDB.Enabled = True
            btnFolder.Enabled = True

            dtDbs = db.SQLGetDataTable("select name from master..sysdatabases where name not in ('master', 'tempdb', 'model', 'msdb')")

            Dim intExists As Integer

            For idx As Integer = 0 To dtDbs.Rows.Count - 1
                dbName = dtDbs.Rows(idx)("name")

                If chckWhichDB.Checked Then
                    ' Reset for each database so that an earlier failure does not exclude this
                    ' one.
                    ex = Nothing
                    Try
                        ' Closing brackets are doubled so that the name stays inside its [ ]
                        ' quoting. The query yields 1 or 0.
                        intExists = CInt(db.SQLExecScalar("if exists(select top 1 1 from [" + dbName.Replace("]", "]]") + "]..sysobjects where name like 'smlouvyprodukt' and xtype = 'U') select 1 else select 0"))
                    Catch e2 As Exception
                        ex = e2
                    End Try

                    ' A check that throws removes the database just as a missing table does.
                    If ex IsNot Nothing OrElse intExists = 0 Then
                        rowsToDelete.Add(dtDbs.Rows(idx))
                    End If
                End If
            Next

            ' Rows are only collected inside the index loop. Delete marks them, and AcceptChanges
            ' then removes them from the table.
            If rowsToDelete.Count > 0 Then
                For Each row As DataRow In rowsToDelete
                    row.Delete()
                Next
                dtDbs.AcceptChanges()
                rowsToDelete.Clear()
            End If

            If dtDbs.Rows.Count > 0 Then
                btnOK.Enabled = True
            Else
                MsgBox("Nebyla nalezena žádná databáze pro aplikaci skriptů.")
            End If

            ' The list is bound even when it is empty.
            cboDB.DataSource = dtDbs
            cboDB.ValueMember = "name"
            cboDB.DisplayMember = "name"

            RuntimeProps.db = db
        End If
    End Sub

    Private Sub btnFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFolder.Click
        Dim fbd As New FolderBrowserDialog()
        If txtFolder.Text <> "" Then fbd.SelectedPath = txtFolder.Text

        If fbd.ShowDialog() Then
            txtFolder.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnd.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The combo's display and value members are both name, so its text is the database name.
        RuntimeProps.dbName = cboDB.Text

        If txtFolder.Text = "" Then
            ' An empty folder falls back to the startup path.
            RuntimeProps.folder = Application.StartupPath
        Else
            RuntimeProps.folder = txtFolder.Text
        End If

        ' Pro objekty skriptu
        RuntimeProps.db.SQLExecNQ("use [" + RuntimeProps.dbName.Replace("]", "]]") + "]")

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

#Region "FORM Events"
    Private Sub Form1_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        Me.Icon = My.Resources.MainIcon
        ' The folder field starts out as the startup path.
        txtFolder.Text = Application.StartupPath
    End Sub
#End Region

End Class
