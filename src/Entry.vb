Public Class Entry

    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)


        Dim form As New Form1
        If (form.ShowDialog() = DialogResult.Cancel) Then
            Return
        End If
        ' Disposed here, on the UI thread: under Mono, finalizing a Form1 that owned a message box
        ' ends the process.
        form.Dispose()
        ' Form2 is shown only after Form1 closes with a result other than Cancel.
        Dim form2 As New Form2
        If (form2.ShowDialog() = DialogResult.Cancel) Then
            Return
        End If

    End Sub

End Class
