''' <summary>
''' Splits SQL script files into batches at GO separators, runs them against the shared
''' RuntimeProps.db, and finds numbered script folders in run order. GetFolders supplies the folder
''' sequence, ReadScript turns one file into batches, and ApplyScript executes those batches one by
''' one while collecting failures into a text report.
''' </summary>
Public Class Script

    Public Shared Function ReadScript(file As String) As Generic.List(Of String)
        Dim sqls As New Generic.List(Of String)

        ' Split by GO
        Dim contents As String = My.Computer.FileSystem.ReadAllText(file, System.Text.Encoding.Default)
        Dim i As New Integer
        Dim currentPos As New Integer
        Dim pos As New Integer
        Dim sql As String
        Do
            ' i is where the search starts and currentPos is where the current batch starts; they
            ' differ only after a GO that begins a word has been skipped.
            pos = contents.IndexOf("GO", i, StringComparison.InvariantCultureIgnoreCase)
            If pos = -1 Then
                sql = contents.Substring(currentPos).Trim()
            Else
                ' A GO followed by a letter or digit, as in GOTO, is not a separator, so the
                ' search resumes past it while the batch keeps growing.
                If pos + 2 < contents.Length AndAlso Char.IsLetterOrDigit(contents.Chars(pos + 2)) Then
                    i = pos + 2
                    Continue Do
                Else
                    ' For "SELECT 1" & vbCrLf & "GO" & vbCrLf & "SELECT 2", GO is found at 10,
                    ' giving "SELECT 1"; the next batch starts at 12 and, with no later GO,
                    ' becomes "SELECT 2".
                    sql = contents.Substring(currentPos, pos - currentPos).Trim()
                End If
            End If

            ' Trim CRLF
            Do While sql.StartsWith(vbCrLf)
                sql = sql.Substring(vbCrLf.Length).TrimStart()
            Loop
            Do While sql.EndsWith(vbCrLf)
                sql = sql.Substring(0, sql.Length - vbCrLf.Length).TrimEnd()
            Loop

            ' A nonzero length converts to True, so empty batches, such as the one after a
            ' trailing GO, are dropped.
            If sql.Length Then
                sqls.Add(sql)
            End If

            ' Steps past the two GO characters; when pos is -1 the loop ends anyway.
            currentPos = pos + 2
            i = pos + 2
        Loop While pos <> -1

        Return sqls
    End Function

    ''' <summary>
    ''' Runs every batch even after one fails and returns 1 if all succeed or 2 if any fail. It
    ''' appends one line per failed part to info and sets info to OK only if it is still empty at
    ''' the end.
    ''' </summary>
    Public Shared Function ApplyScript(file As String, ByRef info As String) As Integer
        Dim ex As Exception = Nothing
        Dim partNo As Integer = 1
        Dim ret As Integer = 1

        For Each sql As String In ReadScript(file)
            ex = Nothing
            Try
                RuntimeProps.db.SQLExecNQ(sql)
            Catch ex2 As Exception
                ex = ex2
            End Try

            If ex IsNot Nothing Then
                If info <> "" Then
                    info &= vbCrLf
                End If
                ' Part numbers are 1-based and count every batch, including the ones that
                ' succeeded.
                info &= "Part " & partNo & " - " & ex.InnerException.Message
                ret = 2
            End If

            partNo += 1
        Next

        If info = "" Then
            info = "OK"
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the subfolders whose name has a two-character numeric prefix before an underscore,
    ''' ordered by that number, so 02_x comes before 10_y. Folders that contain no files are
    ''' skipped.
    ''' </summary>
    Public Shared Function GetFolders(folder As String) As Generic.List(Of String)
        Dim sortedScripts As New Generic.SortedDictionary(Of Integer, String)

        Dim folders = IO.Directory.GetDirectories(folder)
        Dim num As Integer
        Dim folderInfo As String()

        Dim orderedFolders As New Generic.List(Of String)
        For Each subFolder In folders

            folderInfo = Split(IO.Path.GetFileName(subFolder), "_")

            ' A basic check for numeric beginning
            If folderInfo(0).Length <> 2 OrElse Not IsNumeric(folderInfo(0)) Then
                Continue For
            End If

            ' A basic check for empty directory
            If IO.Directory.GetFiles(subFolder).Length < 1 Then
                Continue For
            End If

            ' OK, let's add it
            num = folderInfo(0)
            ' A second folder with the same number makes Add throw an ArgumentException.
            sortedScripts.Add(num, subFolder)
        Next

        If sortedScripts.Count = 0 Then
            Return orderedFolders
        End If

        For Each folder In sortedScripts.Values
            orderedFolders.Add(folder)
        Next

        Return orderedFolders
    End Function
End Class
