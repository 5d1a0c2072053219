''' <summary>
''' Runs backup and restore statements on the master database of the configured server. Before a
''' name goes inside brackets, each ] in it is doubled, and before a path goes inside quotes, each '
''' in it is doubled. A restore always adds WITH REPLACE. When the target database already exists,
''' it also adds MOVE clauses, built by comparing the target's current files with the file list
''' stored in the backup.
''' </summary>
Class DBMaster
    Inherits BaseLogic

    Public Sub New()
        MyBase.New(Zmienne.DBServerName, "master")
    End Sub

    Public Function BackupDatabase(ByVal databaseName As String, ByVal filePathName As String) As Integer
        Dim rc As Integer = 0

        ' Example: database a]b and path C:\k'1.bak give BACKUP DATABASE [a]]b] TO DISK =
        ' 'C:\k''1.bak'.
        Dim sSql As String = "BACKUP DATABASE [" & Replace(databaseName, "]", "]]") & "] TO DISK = '" & Replace(filePathName, "'", "''") & "'"

        rc = ADONET.ExecuteQuery(ConnectionString, sSql)

        Return rc
    End Function


    Public Function RestoreDatabase(ByVal databaseName As String, ByVal filePathName As String) As Integer
        ' A missing file shows a message box and returns 0 without running any SQL.
        If System.IO.File.Exists(filePathName) = False Then
            MsgBox("Nieprawidłowy plik", MsgBoxStyle.Critical)
            Return 0
        End If

        Dim rc As Integer = 0

        Dim sSql As String = "RESTORE DATABASE [" & Replace(databaseName, "]", "]]") & "] FROM DISK = '" & Replace(filePathName, "'", "''") & "'"
        ' REPLACE lets the restore overwrite an existing database of that name, even one
        ' created from a different backup; MOVE puts the backup's files where that database's are.
        sSql &= " WITH REPLACE" & getWithMoveForRestore(databaseName, filePathName)
        rc = ADONET.ExecuteQuery(ConnectionString, sSql)

        Return rc
    End Function

    ''' <summary>
    ''' Returns extra MOVE clauses, each starting with a comma so that it can follow WITH REPLACE.
    ''' It returns an empty string when the database does not exist, has no file rows, or the backup
    ''' lists no files.
    ''' </summary>
    Private Function getWithMoveForRestore(ByVal sBaza As String, ByVal sPlik As String) As String
        Dim sSql As String = "select dbid from sysdatabases where name='" & Replace(sBaza, "'", "''") & "'"

        Dim row As DataRow = Nothing
        Dim dt As DataTable = ADONET.GetQuery(ConnectionString, sSql, False)
        Dim dbId As Integer = -1
        If ADONET.DTRowCount(dt) > 0 Then dbId = ADONET.CorrectNull(dt.Rows(0)(0), 0)
        If dbId < 1 Then
            Return ""
        End If

        Dim mdfFrom As String = ""
        Dim ldfFrom As String = ""

        Dim mdfTo As String = ""
        Dim ldfTo As String = ""


        ' Type 0 rows are data files and type 1 rows are log files; if several rows share a type,
        ' the last one read wins.
        sSql = "select name,physical_name,type from sys.master_files where database_id=" & dbId.ToString()
        dt = ADONET.GetQuery(ConnectionString, sSql, False)
        If ADONET.DTRowCount(dt) < 1 Then
            Return ""
        End If

        For Each row In dt.Rows
            Dim fileType As Integer = ADONET.CorrectNull(row("type"), -1)
            If fileType = 0 Then
                mdfFrom = ADONET.CorrectNull(row("name"), "").Trim()
                mdfTo = ADONET.CorrectNull(row("physical_name"), "").Trim()
            Else
                If fileType = 1 Then
                    ldfFrom = ADONET.CorrectNull(row("name"), "").Trim()
                    ldfTo = ADONET.CorrectNull(row("physical_name"), "").Trim()
                End If
            End If
        Next

        Dim mdfFromBak As String = ""
        Dim ldfFromBak As String = ""
        ' Reads the file list stored in the backup. Its logical names replace the ones found
        ' above, and its physical paths are kept for comparison.
        sSql = "RESTORE FILELISTONLY from disk='" & Replace(sPlik, "'", "''") & "'"
        dt = ADONET.GetQuery(ConnectionString, sSql, False)
        If ADONET.DTRowCount(dt) < 1 Then
            Return ""
        End If
        For Each row In dt.Rows
            Dim sType As String = ADONET.CorrectNull(row("Type"), "").Trim()
            Dim sLogicalName As String = ADONET.CorrectNull(row("LogicalName"), "").Trim()
            sType = sType.Trim().ToLower()
            ' MOVE names the backup's logical file, which may differ from the target's.
            If sType = "d" Then
                mdfFrom = sLogicalName
                mdfFromBak = ADONET.CorrectNull(row("PhysicalName"), "").Trim
            Else
                If sType = "l" Then
                    ldfFrom = sLogicalName
                    ldfFromBak = ADONET.CorrectNull(row("PhysicalName"), "").Trim
                End If
            End If
        Next

        Dim rc As String = ""
        If mdfFrom <> "" AndAlso mdfTo <> "" Then

            ' A MOVE is added only when the backup's path differs from the target's current path,
            ' ignoring case. For example, backup C:\old\x.mdf and target D:\data\y.mdf give , MOVE
            ' 'x' TO 'D:\data\y.mdf'.
            If mdfFromBak.ToLower <> mdfTo.ToLower Then rc &= ", MOVE '" & mdfFrom & "' TO '" & mdfTo & "'"

        End If

        If ldfFrom <> "" AndAlso ldfTo <> "" Then
            If ldfFromBak.ToLower <> ldfTo.ToLower Then rc &= ", MOVE '" & ldfFrom & "' TO '" & ldfTo & "'"
        End If
        Return rc
    End Function

End Class
