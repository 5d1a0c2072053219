''' <summary>
''' Runs the archiving library from the command line:
'''   authorise                                    shows the SQL Server dialog
'''   list                                         lists the companies and their databases
'''   backup|restore company type file             backs up or restores one database
'''   backup-async|restore-async company type file the same on the background worker
''' The type is a CloudInterface.eDatabaseType: eFirma, eKadry, eKsiega, eMagazyn or eCalritixCommon.
''' </summary>
Module Program

    ''' <summary>
    ''' Declared WithEvents so that OnProgressChanged and OnCompleted can receive the library's
    ''' events through their Handles clauses. Main assigns it before any command runs.
    ''' </summary>
    Private WithEvents _cloud As CloudInterface
    ''' <summary>
    ''' Starts unsignalled, and OnCompleted sets it. The async commands block on it so that Main
    ''' does not return before the background job reports its result.
    ''' </summary>
    Private ReadOnly _completed As New Threading.ManualResetEvent(False)

    Function Main(ByVal args As String()) As Integer
        ' UTF-8 without a byte-order mark lets the Polish messages print their diacritics, and no
        ' BOM bytes come before the first line.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' With no arguments the program prints usage and exits with 1 before a CloudInterface is
        ' ever created.
        If args.Length = 0 Then Return Usage()
        _cloud = New CloudInterface()

        Select Case args(0)
            Case "authorise"
                Console.WriteLine("Authorise: " & _cloud.Authorise())
                Console.WriteLine("Serwer: " & _cloud.getServerSettings())
            Case "list"
                Dim rc As Integer
                Dim companies As List(Of CloudInterface.Company) = _cloud.GetCompaniesList(rc)
                ' A Nothing list prints that there are no companies and still exits with 0. An
                ' empty list prints nothing at all.
                If IsNothing(companies) Then
                    Console.WriteLine("Brak firm")
                    Return 0
                End If
                For Each company As CloudInterface.Company In companies
                    Console.WriteLine(company.CompanyDatabaseName & " (" & company.CompanyDisplayName & "): kadry " & company.hasKadryDatabase &
                                      ", księga " & company.hasKsiegaDatabase & ", magazyn " & company.hasMagazynDatabase)
                Next
            Case "backup", "restore", "backup-async", "restore-async"
                If args.Length <> 4 Then Return Usage()
                ' Parsing ignores case, so "ekadry" gives eKadry. A name that is not in the enum
                ' makes Enum.Parse throw, and a numeric string is also accepted.
                Dim type As CloudInterface.eDatabaseType = [Enum].Parse(GetType(CloudInterface.eDatabaseType), args(2), True)
                Select Case args(0)
                    Case "backup"
                        Console.WriteLine("BackupDatabase: " & _cloud.BackupDatabase(args(1), type, args(3)))
                    Case "restore"
                        Console.WriteLine("RestoreDatabase: " & _cloud.RestoreDatabase(args(1), type, args(3)))
                    Case "backup-async"
                        ' Events are switched on before the job starts, so its progress and
                        ' completion reach the handlers below.
                        _cloud.enableBackupEvents()
                        Console.WriteLine("BackupDatabaseAsync: " & _cloud.BackupDatabaseAsync(args(1), type, args(3)))
                        ' This waits with no timeout, so Main only goes on once a completed event
                        ' has fired.
                        _completed.WaitOne()
                    Case "restore-async"
                        _cloud.enableRestoreEvents()
                        Console.WriteLine("RestoreDatabaseAsync: " & _cloud.RestoreDatabaseAsync(args(1), type, args(3)))
                        _completed.WaitOne()
                End Select
            Case Else
                Return Usage()
        End Select
        ' The exit code is 0 whatever the library returned, because backup and restore codes are
        ' only printed.
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1, which Main passes back as the process exit code.
    ''' </summary>
    Private Function Usage() As Integer
        Console.WriteLine("Użycie: CalritixArchiwizacjaExample.exe authorise | list | backup|restore|backup-async|restore-async <firma> <typ bazy> <plik>")
        Return 1
    End Function

    ''' <summary>
    ''' One handler serves both the backup and the restore progress events.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal percentage As Integer, ByVal description As String) Handles _cloud.BackupProgressChanged, _cloud.RestoreProgressChanged
        Console.WriteLine(percentage & "% " & description)
    End Sub

    ''' <summary>
    ''' Setting the event releases the WaitOne in Main, so the process can exit after printing the
    ''' job's code.
    ''' </summary>
    Private Sub OnCompleted(ByVal result As Integer) Handles _cloud.BackupCompleted, _cloud.RestoreCompleted
        Console.WriteLine("Zakończono: " & result)
        _completed.Set()
    End Sub
End Module
