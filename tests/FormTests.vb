''' <summary>
''' Drives Form1 and Form2 the way a user would, both through Entry.Main and by creating them
''' directly, using Windows Forms timers to act while a modal loop or message box blocks the test
''' thread. Form1 signs in to a StandIn server and lists its databases in cboDB. Pressing OK stores
''' the chosen database, folder and connection in RuntimeProps and opens Form2, which lists the
''' scripts of numbered folders. The SignIn helpers close every other open form on each tick, so a
''' message box raised by a sign-in cannot stall the click. Tests share RuntimeProps, and the
''' assembly turns parallel test runs off.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub ProgramStartsWithSignInAndKonecEndsIt()
        Dim shown As Form1 = Nothing
        Dim iconPixel As Integer
        ' Main blocks in the message loop until the program ends, so a timer ticking on that same
        ' thread is what plays the user here.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   shown = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                                   ' Form1 may not be up yet, so the handler just waits for the
                                   ' next tick.
                                   If shown Is Nothing Then Return
                                   t.Stop()
                                   ' The icon is read before btnEnd closes the form.
                                   iconPixel = shown.Icon.ToBitmap().GetPixel(8, 8).ToArgb()
                                   shown.btnEnd.PerformClick()
                               End Sub
            t.Start()
            Entry.Main()
        End Using
        ' The placeholder MainIcon is plain white; Form2 never opens.
        Assert.Equal(Drawing.Color.White.ToArgb(), iconPixel)
        ' Konec leaves Form1 with Cancel, and once Main returns no form is left open.
        Assert.Equal(DialogResult.Cancel, shown.DialogResult)
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Public Sub SignInListsTheDatabasesOrOnlyTheSupportedOnes()
        Dim s As New StandIn("alfa", "beta", "gama")
        ' Only beta gets this table, and the supported-only list further down holds just beta.
        s.Open("beta").SQLExecNQ("create table smlouvyprodukt (id int)")

        Using form As Form1 = SignIn(s, StandIn.Password, False)
            Assert.Equal({"alfa", "beta", "gama"}, Listed(form))
            ' After a good sign-in the choice fields are on and the login fields are off.
            Assert.True(form.btnOK.Enabled AndAlso form.txtFolder.Enabled AndAlso form.btnFolder.Enabled AndAlso form.cboDB.Enabled)
            Assert.False(form.btnLogin.Enabled OrElse form.txtPwd.Enabled)
        End Using
        Using form As Form1 = SignIn(s, StandIn.Password, True)
            Assert.Equal({"beta"}, Listed(form))
        End Using
    End Sub

    <Fact>
    Public Sub FailedSignInEnablesTheFieldsAgain()
        Dim s As New StandIn("alfa")
        Using form As Form1 = SignIn(s, "spatne", False)
            ' After a refused login the sign-in fields are on again and the choice fields stay
            ' off.
            Assert.True(form.btnLogin.Enabled AndAlso form.txtServer.Enabled AndAlso form.txtUser.Enabled AndAlso form.txtPwd.Enabled AndAlso form.chckWinAuth.Enabled)
            Assert.False(form.btnOK.Enabled OrElse form.cboDB.Enabled)
        End Using
        ' No supported database: its message, and nothing to go on with.
        Using form As Form1 = SignIn(s, StandIn.Password, True)
            ' This server's only database, alfa, has no smlouvyprodukt table, so the
            ' supported-only list is empty.
            Assert.Empty(Listed(form))
            Assert.False(form.btnOK.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub FolderIsChosenInTheDialogAndCancelKeepsTheOldOne()
        Using form As Form1 = SignIn(New StandIn("alfa"), StandIn.Password, False)
            Dim old As String = form.txtFolder.Text
            Browse(form, False)
            Assert.Equal(old, form.txtFolder.Text)
            Browse(form, True)
            ' Cancel kept the old text; OK takes the chosen folder, which is the Personal folder.
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), form.txtFolder.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GoingOnOpensTheScriptsOnTheChosenDatabaseAndTheProgramFolder()
        Dim s As New StandIn("alfa", "beta")
        Dim opened As Form2 = Nothing
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim first As Form1 = Application.OpenForms.OfType(Of Form1)().FirstOrDefault()
                                   ' btnLogin is on only before a sign-in, so later ticks skip
                                   ' this and just wait for Form2.
                                   If first IsNot Nothing AndAlso first.btnLogin.Enabled Then
                                       SignIn(first, s, StandIn.Password, False)
                                       first.cboDB.SelectedIndex = 1
                                       ' An empty folder is replaced by Application.StartupPath,
                                       ' as checked below.
                                       first.txtFolder.Text = ""
                                       first.btnOK.PerformClick()
                                   End If
                                   opened = Application.OpenForms.OfType(Of Form2)().FirstOrDefault()
                                   If opened Is Nothing Then Return
                                   t.Stop()
                                   opened.btnEnd.PerformClick()
                               End Sub
            t.Start()
            Entry.Main()
        End Using
        Assert.NotNull(opened)
        Assert.Equal("beta", RuntimeProps.dbName)
        Assert.Equal(Application.StartupPath, RuntimeProps.folder)
        ' The connection kept in RuntimeProps has been switched to beta.
        Assert.Equal("beta", RuntimeProps.db.DBNameInUse)
    End Sub

    <Fact>
    Public Sub ScriptsAreListedByNumberedFolderAndKonecCloses()
        Dim dir As String = StandIn.NewFolder()
        ' notes, 1_x, readme.txt and the 03_empty folder are expected to be left out; groups and
        ' files come back in name order.
        For Each f As String In {"10_c/z.sql", "02_b/b.sql", "02_b/readme.txt", "01_a/01_tabulka.sql", "01_a/02_data.sql", "01_a/03_index.sql", "notes/n.sql", "1_x/x.sql"}
            Directory.CreateDirectory(Path.Combine(dir, Path.GetDirectoryName(f)))
            File.WriteAllText(Path.Combine(dir, f), "select 1")
        Next
        Directory.CreateDirectory(Path.Combine(dir, "03_empty"))
        ' Form2 reads the folder from RuntimeProps, so it is set before the form is made.
        RuntimeProps.folder = dir

        Dim form As New Form2()
        form.Show()
        Assert.Equal({"01_a", "02_b", "10_c"}, form.lv.Groups.Cast(Of ListViewGroup)().Select(Function(g) g.Header))
        Dim items As ListViewItem() = form.lv.Items.Cast(Of ListViewItem)().ToArray()
        Assert.Equal({"01_tabulka.sql", "02_data.sql", "03_index.sql", "b.sql", "z.sql"}, items.Select(Function(i) i.Text))
        ' Every script starts checked, with one subitem next to its name.
        Assert.All(items, Sub(i) Assert.True(i.Checked AndAlso i.SubItems.Count = 2))
        form.btnEnd.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    ' Fills in Form1 as a user does and presses "Přihlásit"; any message box is dismissed.
    Private Shared Function SignIn(s As StandIn, password As String, supportedOnly As Boolean) As Form1
        Dim form As New Form1()
        form.Show()
        SignIn(form, s, password, supportedOnly)
        Return form
    End Function

    ''' <summary>
    ''' This overload serves a Form1 that Main has already shown.
    ''' </summary>
    Private Shared Sub SignIn(form As Form1, s As StandIn, password As String, supportedOnly As Boolean)
        form.txtServer.Text = s.Address
        form.chckWinAuth.Checked = False
        form.txtUser.Text = StandIn.User
        form.txtPwd.Text = password
        form.chckWhichDB.Checked = supportedOnly
        ' btnLogin may show a message box, which blocks PerformClick until it is closed; the timer
        ' closes every form other than Form1, so the click can return.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' ToArray copies the list first, since closing a form changes
                                   ' OpenForms in the middle of the loop.
                                   For Each other As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
                                       other.Close()
                                   Next
                               End Sub
            t.Start()
            form.btnLogin.PerformClick()
        End Using
    End Sub

    ' Presses "...", picks the first folder under Desktop in the dialog (the home folder), and
    ' presses OK or Cancel.
    Private Shared Sub Browse(form As Form1, ok As Boolean)
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' The folder dialog is modal, so it is found as the first open
                                   ' form other than Form1.
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                                   If dialog Is Nothing Then Return
                                   t.Stop()
                                   Dim tree As TreeView = dialog.Controls.OfType(Of TreeView)().First()
                                   tree.Nodes(0).Expand()
                                   tree.SelectedNode = tree.Nodes(0).Nodes(0)
                                   If ok Then CType(dialog.AcceptButton, Button).PerformClick() Else dialog.CancelButton.PerformClick()
                               End Sub
            t.Start()
            form.btnFolder.PerformClick()
        End Using
    End Sub

    Private Shared Function Listed(form As Form1) As String()
        ' cboDB is bound to a DataTable whose name column holds the database names.
        Return CType(form.cboDB.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name"))).ToArray()
    End Function
End Class
