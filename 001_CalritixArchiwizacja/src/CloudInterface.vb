''' <summary>
''' Gives callers backup, restore and a company list, and reports progress through events. Each call
''' first turns a company name and database type into a real database name through FirmyLogic, then
''' runs the SQL through DBMaster against master. The synchronous methods wrap the work in calls to
''' a progress object, and this class re-raises that object's events as its own public events. The
''' async variants store their arguments in fields, record the job kind and run the same synchronous
''' method on a BackgroundWorker. The completion handler passes the result on and clears the job
''' kind, so an instance runs one async job at a time.
''' </summary>
Public Class CloudInterface

    Enum eDatabaseType
        eFirma = 0
        eKadry
        eKsiega
        eMagazyn
        eCalritixCommon
    End Enum

    ''' <summary>
    ''' One row of the firmy table as built by GetCompaniesList; each has...Database flag is True
    ''' when the matching column holds a non-empty value.
    ''' </summary>
    Structure Company
        Dim CompanyDatabaseName As String
        Dim CompanyDisplayName As String
        Dim hasKadryDatabase As Boolean
        Dim hasKsiegaDatabase As Boolean
        Dim hasMagazynDatabase As Boolean
    End Structure

    Public Event BackupProgressChanged(ByVal percentage As Integer, ByVal description As String)
    Public Event RestoreProgressChanged(ByVal percentage As Integer, ByVal description As String)

    Public Event BackupCompleted(ByVal result As Integer)
    Public Event RestoreCompleted(ByVal result As Integer)

    ''' <summary>
    ''' Progress objects whose JobCompleted and ProgressChanged events are handled below and
    ''' re-raised as this class's public events.
    ''' </summary>
    Private WithEvents _backupProgress As New cBackupProgress
    Private WithEvents _restoreProgress As New cRestoreProgress

    Dim _firmyLogic As FirmyLogic = Nothing

    ''' <summary>
    ''' Created on the first async call and reused by later ones.
    ''' </summary>
    Private WithEvents _backgroundWorker As System.ComponentModel.BackgroundWorker = Nothing
    ''' <summary>
    ''' Records which async job is running; eNotSet means the instance is free. It is set before the
    ''' worker starts and cleared only in RunWorkerCompleted.
    ''' </summary>
    Private _asyncJob As eAsyncJob = eAsyncJob.eNotSet
    ''' <summary>
    ''' Arguments of the pending async job. They are held here because RunWorkerAsync is called
    ''' without an argument, so DoWork reads them back from these fields.
    ''' </summary>
    Private _companyDatabaseName As String = ""
    Private _databaseType As eDatabaseType = eDatabaseType.eMagazyn
    Private _filePathName As String = ""
    Private Enum eAsyncJob
        eNotSet = 0
        eBackup = 1
        eRestore = 2
    End Enum

    ''' <summary>
    ''' Switches on the backup progress object's events and returns the value read back from that
    ''' object.
    ''' </summary>
    Public Function enableBackupEvents() As Boolean
        _backupProgress.ProgressEventActive = True
        Return _backupProgress.ProgressEventActive
    End Function

    Public Function enableRestoreEvents() As Boolean
        _restoreProgress.ProgressEventActive = True
        Return _restoreProgress.ProgressEventActive
    End Function

    Public Sub New()
        Init()
    End Sub

    Private Sub Init()
        ' Zmienne.Init runs first so that FirmyLogic picks up the server and common database name
        ' when it is constructed.
        Zmienne.Init()
        _firmyLogic = New FirmyLogic()
    End Sub

    Public Function getServerSettings() As String
        Return Zmienne.DBServerName
    End Function

    ''' <summary>
    ''' Shows the server settings dialog. On OK it reloads the settings and rebuilds FirmyLogic so
    ''' that later calls use the new connection, then reports whether the settings are complete; any
    ''' other result returns False and changes nothing.
    ''' </summary>
    Public Function Authorise() As Boolean
        Dim frm As New CalritixLib.frmSqlServer()
        frm.ShowDialog()
        Dim result As System.Windows.Forms.DialogResult = frm.DialogResult
        frm.Dispose()
        If result <> System.Windows.Forms.DialogResult.OK Then Return False
        Zmienne.ReInit()
        Init()
        Return isAuthorised()
    End Function

    ''' <summary>
    ''' Settings count as complete when a server name is set and, for a positive Authorization, a
    ''' login is set as well; the password is not checked.
    ''' </summary>
    Public Function isAuthorised() As Boolean
        If Zmienne.DBServerName = "" Then Return False
        If Zmienne.Authorization > 0 Then
            If Zmienne.Login = "" Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs a backup and returns its code: -3 when no database name is found for the company and
    ''' type, otherwise DBMaster's result with -1 turned into 0. JobEnd receives the final code on
    ''' both return paths.
    ''' </summary>
    Public Function BackupDatabase(ByVal companyDatabaseName As String, ByVal databaseType As eDatabaseType, ByVal filePathName As String) As Integer
        Dim rc As Integer = 0
        _backupProgress.JobStart()
        Dim databaseName As String = _firmyLogic.getDbName(companyDatabaseName, databaseType)
        If databaseName = "" Then
            rc = -3
            _backupProgress.JobEnd(rc)
            Return rc
        End If

        Dim dbmaster As New DBMaster()

        _backupProgress.TimerStart("Wykonywanie kopii...")
        rc = dbmaster.BackupDatabase(databaseName, filePathName)
        If rc = -1 Then rc = 0 ' bez kopii check constraint!!!
        _backupProgress.TimerStop()
        _backupProgress.JobEnd(rc)

        Return rc
    End Function


    ''' <summary>
    ''' Same flow as BackupDatabase, using the restore progress object and DBMaster.RestoreDatabase.
    ''' </summary>
    Public Function RestoreDatabase(ByVal companyDatabaseName As String, ByVal databaseType As eDatabaseType, ByVal filePathName As String) As Integer
        Dim rc As Integer = 0
        _restoreProgress.JobStart()
        Dim databaseName As String = _firmyLogic.getDbName(companyDatabaseName, databaseType)
        If databaseName = "" Then
            rc = -3
            _restoreProgress.JobEnd(rc)
            Return rc
        End If

        Dim dbmaster As New DBMaster()

        _restoreProgress.TimerStart("Przywracanie kopii...")
        rc = dbmaster.RestoreDatabase(databaseName, filePathName)
        If rc = -1 Then rc = 0 ' bez kopii check constraint!!!

        _restoreProgress.TimerStop()
        _restoreProgress.JobEnd(rc)
        Return rc
    End Function


    ''' <summary>
    ''' Returns Nothing, not an empty list, when the firmy table has no rows; rc is set to 0 on
    ''' every path. A blank description falls back to the database name.
    ''' </summary>
    Public Function GetCompaniesList(ByRef rc As Integer) As List(Of Company)
        Dim companies As New List(Of Company)
        rc = 0
        Dim dt As DataTable = _firmyLogic.getFirmyDT
        If ADONET.DTRowCount(dt) < 1 Then Return Nothing
        For Each row As DataRow In dt.Rows
            Dim firma As Company = New Company

            firma.CompanyDatabaseName = ADONET.CorrectNull(row("nazwa"), "")
            firma.CompanyDisplayName = ADONET.CorrectNull(row("opis"), "")
            firma.hasKadryDatabase = ADONET.CorrectNull(row("baza_kadry"), "") <> ""
            firma.hasKsiegaDatabase = ADONET.CorrectNull(row("baza_kpir"), "") <> ""
            firma.hasMagazynDatabase = ADONET.CorrectNull(row("baza_magazyn"), "") <> ""
            If firma.CompanyDisplayName = "" Then firma.CompanyDisplayName = firma.CompanyDatabaseName
            companies.Add(firma)
        Next
        Return companies
    End Function


    ''' <summary>
    ''' Returns -1 without starting anything while another async job is running. Otherwise it
    ''' returns AsyncJobStart's code, and the result arrives later through BackupCompleted.
    ''' </summary>
    Public Function BackupDatabaseAsync(ByVal companyDatabaseName As String, ByVal databaseType As eDatabaseType, ByVal filePathName As String) As Integer
        If _asyncJob <> eAsyncJob.eNotSet Then Return -1
        _companyDatabaseName = companyDatabaseName
        _databaseType = databaseType
        _filePathName = filePathName

        If IsNothing(_backgroundWorker) Then
            _backgroundWorker = New System.ComponentModel.BackgroundWorker
        End If

        ' The job kind must be set before RunWorkerAsync, because DoWork picks the operation from
        ' it.
        _asyncJob = eAsyncJob.eBackup
        Dim rc As Integer = _backupProgress.AsyncJobStart()
        _backgroundWorker.RunWorkerAsync()

        Return rc
    End Function


    Public Function RestoreDatabaseAsync(ByVal companyDatabaseName As String, ByVal databaseType As eDatabaseType, ByVal filePathName As String) As Integer
        If _asyncJob <> eAsyncJob.eNotSet Then Return -1
        _companyDatabaseName = companyDatabaseName
        _databaseType = databaseType
        _filePathName = filePathName

        If IsNothing(_backgroundWorker) Then
            _backgroundWorker = New System.ComponentModel.BackgroundWorker
        End If

        _asyncJob = eAsyncJob.eRestore

        Dim rc As Integer = _restoreProgress.AsyncJobStart()

        _backgroundWorker.RunWorkerAsync()

        Return rc
    End Function

    ''' <summary>
    ''' These four handlers only forward their arguments to the matching public events.
    ''' </summary>
    Private Sub _backupProgress_JobCompleted(ByVal rc As Integer) Handles _backupProgress.JobCompleted
        RaiseEvent BackupCompleted(rc)
    End Sub

    Private Sub _backupProgress_ProgressChanged(ByVal percentage As Integer, ByVal description As String) Handles _backupProgress.ProgressChanged
        RaiseEvent BackupProgressChanged(percentage, description)
    End Sub

    Private Sub _restoreProgress_JobCompleted(ByVal rc As Integer) Handles _restoreProgress.JobCompleted
        RaiseEvent RestoreCompleted(rc)
    End Sub

    Private Sub _restoreProgress_ProgressChanged(ByVal percentage As Integer, ByVal description As String) Handles _restoreProgress.ProgressChanged
        RaiseEvent RestoreProgressChanged(percentage, description)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and calls the same synchronous methods as direct callers use; if
    ''' no job kind is set, the result stays -1.
    ''' </summary>
    Private Sub _backgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _backgroundWorker.DoWork
        Dim rc As Integer = -1
        Select Case _asyncJob
            Case eAsyncJob.eBackup
                rc = Me.BackupDatabase(_companyDatabaseName, _databaseType, _filePathName)
            Case eAsyncJob.eRestore
                rc = Me.RestoreDatabase(_companyDatabaseName, _databaseType, _filePathName)
        End Select
        e.Result = rc
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the starting thread when that thread has a
    ''' synchronization context, such as a Windows Forms UI thread. A job that threw reports -2,
    ''' the query execute error, since reading its Result would rethrow.
    ''' </summary>
    Private Sub _backgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _backgroundWorker.RunWorkerCompleted
        Dim rc As Integer = If(IsNothing(e.Error), CInt(e.Result), -2)

        Select Case _asyncJob
            Case eAsyncJob.eBackup
                _backupProgress.AsyncJobEnd(rc)
            Case eAsyncJob.eRestore
                _restoreProgress.AsyncJobEnd(rc)
        End Select

        ' Cleared last, after the result is passed on, so a new async call is refused with -1
        ' until this one has fully finished.
        _asyncJob = eAsyncJob.eNotSet
    End Sub

    Private Shared Sub Wait(ByVal ms As Integer)
        System.Threading.Thread.Sleep(ms)
    End Sub

    Friend ReadOnly Property BackupStatusDescription As String
        Get
            Return _backupProgress.StatusDescription
        End Get
    End Property

    Friend ReadOnly Property RestoreStatusDescription As String
        Get
            Return _restoreProgress.StatusDescription
        End Get
    End Property
End Class
