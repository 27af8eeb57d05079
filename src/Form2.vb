''' <summary>
''' Lists the .sql scripts of each numbered subfolder of RuntimeProps.folder as checkable items
''' grouped by folder, then runs the checked ones in list order through Script.ApplyScript and shows
''' each result beside its file. RuntimeProps.db has to be set before the run starts.
''' </summary>
Public Class Form2

    Private Sub Form2_HandleCreated(sender As Object, e As System.EventArgs) Handles Me.HandleCreated
        Me.Icon = My.Resources.MainIcon
    End Sub

    Private Sub Form2_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim folders = Script.GetFolders(RuntimeProps.folder)
        For Each folder In folders
            ' The group key is the full folder path, while the header shows only the folder name.
            Dim grp = lv.Groups.Add(folder, IO.Path.GetFileName(folder))

            Dim files = IO.Directory.GetFiles(folder)
            ' Sorting by full path makes the scripts of one folder run in name order.
            Array.Sort(files)
            For Each filename In files
                If Not IO.Path.GetExtension(filename).Equals(".sql", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim lvi = New ListViewItem(IO.Path.GetFileName(filename), grp)
                lvi.Checked = True
                ' This empty second column is later filled with the script's result text.
                lvi.SubItems.Add("")
                ' The path is wrapped in an array because btnExec_Click reads it back as Tag(0).
                lvi.Tag = New Object() {filename}
                lv.Items.Add(lvi)
            Next
        Next
    End Sub

    Private Sub btnExec_Click(sender As System.Object, e As System.EventArgs) Handles btnExec.Click
        ' The button is never re-enabled, so the scripts are applied once per open form.
        btnExec.Enabled = False
        For Each lvi As ListViewItem In lv.Items
            If lvi.Checked = False Then
                Continue For
            End If

            Dim res As String = ""
            Dim file As String = lvi.Tag(0)
            Script.ApplyScript(file, res)

            lvi.SubItems(1).Text = res

            ' Lets the list repaint each result before the next script starts.
            Application.DoEvents()
        Next
        MsgBox("Aplikace skriptů byla dokončena.")
    End Sub

    Private Sub btnEnd_Click(sender As System.Object, e As System.EventArgs) Handles btnEnd.Click
        Me.Close()
    End Sub
End Class
