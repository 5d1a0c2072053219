''' <summary>
''' Exercises CloudInterface, the settings dialog and TestServerLogic against the server that one
''' shared SqlServerFixture starts for the whole class. xUnit builds a new instance per test, and
''' the constructor reinstalls the fixture's server, login and password each time. As a result,
''' tests that overwrite the registry or Zmienne fields start clean, and those that change Zmienne
''' call ReInit in Finally. Backup files get unique names inside the fixture's data folder. The
''' expected return codes are 0 for success, -3 for an unknown company or empty database column, -2
''' for a background job that cannot connect, and -1 for a background job refused while one runs.
''' </summary>
Public Class CloudInterfaceTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly _server As SqlServerFixture

    Public Sub New(ByVal server As SqlServerFixture)
        _server = server
        ' Needed because tests such as the Authorise ones change the stored settings, and the
        ' shared fixture would otherwise carry those changes into the next test.
        _server.UseSettings(server.Server, SqlServerFixture.Login, SqlServerFixture.Password)
    End Sub

    Private Function BackupFile() As String
        ' The "N" format gives 32 hex digits without dashes, so each call names a new file in the
        ' folder the fixture deletes.
        Return Path.Combine(_server.DataFolder, Guid.NewGuid().ToString("N") & ".bak")
    End Function

    Private Function Documents(Optional ByVal database As String = "ALFA_KPIR") As String()
        ' Ordering by numer makes the array comparisons independent of row order. The default
        ' database is the one the fixture seeds with two documents.
        Return _server.Query(database, "select numer from dokumenty order by numer").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ''' <summary>
    ''' Shows Authorise's dialog and, once it is open, fills it in and presses OK, or Cancel when
    ''' no server is given.
    ''' </summary>
    Private Function AuthoriseWith(ByVal cloud As CloudInterface, ByVal serverName As String) As Boolean
        ' Authorise shows the dialog modally and blocks this thread. The dialog's message loop
        ' still processes this Windows Forms timer, so the Tick handler runs while Authorise
        ' waits.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                ' Polls every 200 ms until a frmSqlServer appears among the open forms.
                Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f Is frmSqlServer)
                If IsNothing(form) Then Return
                ' Stopped before acting so that a later tick cannot fill in or click the form a
                ' second time.
                timer.Stop()
                If serverName = "" Then
                    CType(form.Controls("btnCancel"), Button).PerformClick()
                    Return
                End If
                form.Controls("txtServer").Text = serverName
                ' Index 1 is the SQL Server login choice, which the dialog stores as Authorization
                ' 1.
                CType(form.Controls("cmbAuthorization"), ComboBox).SelectedIndex = 1
                form.Controls("txtLogin").Text = SqlServerFixture.Login
                form.Controls("txtPassword").Text = SqlServerFixture.Password
                CType(form.Controls("btnOK"), Button).PerformClick()
            End Sub
        timer.Start()
        Return cloud.Authorise()
    End Function

    <Fact>
    Public Sub AuthoriseStoresTheEnteredServerAndReadsItBack()
        ' Empty server and login make the new CloudInterface start unauthorised.
        _server.UseSettings("", "", "")
        Dim cloud As New CloudInterface()
        Assert.False(cloud.isAuthorised())

        Assert.True(AuthoriseWith(cloud, _server.Server))

        Assert.Equal(_server.Server, cloud.getServerSettings())
        Assert.True(cloud.isAuthorised())
        Dim stored As CalritixRegistry.structSettings = CalritixRegistry.GetSettings()
        ' Authorization is compared as the text "1" because the dialog stores the combo index.
        Assert.Equal({_server.Server, "1", SqlServerFixture.Login, SqlServerFixture.Password},
                     {stored.ServerName, stored.Authorization.ToString(), stored.Login, stored.Password})
        ' The fixture inserts three companies, so a count of 3 shows the newly entered settings
        ' reached the common database.
        Assert.Equal(3, cloud.GetCompaniesList(0).Count)
    End Sub

    <Fact>
    Public Sub AuthoriseCancelledStoresNothing()
        ' With "elsewhere" stored and the dialog cancelled, both the registry and the library
        ' still report "elsewhere", which proves Cancel saved nothing.
        _server.UseSettings("elsewhere", SqlServerFixture.Login, SqlServerFixture.Password)
        Dim cloud As New CloudInterface()

        Assert.False(AuthoriseWith(cloud, ""))

        Assert.Equal("elsewhere", CalritixRegistry.GetSettings().ServerName)
        Assert.Equal("elsewhere", cloud.getServerSettings())
    End Sub

    <Fact>
    Public Sub CompaniesAreListedWithDisplayNameFallbackAndDatabaseFlags()
        Dim rc As Integer = -1
        Dim companies As List(Of CloudInterface.Company) = New CloudInterface().GetCompaniesList(rc)

        Assert.Equal(0, rc)
        Dim alfa As CloudInterface.Company = companies.Single(Function(c) c.CompanyDatabaseName = "ALFA")
        Dim beta As CloudInterface.Company = companies.Single(Function(c) c.CompanyDatabaseName = "BETA")
        ' A NULL description and an empty one both fall back to the company name. The names are
        ' sorted so the list's own order does not matter.
        Assert.Equal({"Alfa sp. z o.o.", "BETA", "Kowalski's"}, companies.Select(Function(c) c.CompanyDisplayName).OrderBy(Function(n) n).ToArray())
        ' Flags follow the column values, not whether the database exists: a set kadry name counts
        ' even though no such database was created, and an empty magazyn name counts as none.
        Assert.Equal({True, True, False}, {alfa.hasKadryDatabase, alfa.hasKsiegaDatabase, alfa.hasMagazynDatabase})
        Assert.Equal({False, False, True}, {beta.hasKadryDatabase, beta.hasKsiegaDatabase, beta.hasMagazynDatabase})
    End Sub

    <Fact>
    Public Sub RestoreBringsBackTheBackedUpRows()
        Dim cloud As New CloudInterface()
        Dim file As String = BackupFile()
        Dim before As String() = Documents()

        Assert.Equal(0, cloud.BackupDatabase("ALFA", CloudInterface.eDatabaseType.eKsiega, file))
        ' Replacing the rows makes the restore's effect visible as a return to the two seeded
        ' documents.
        _server.Execute("ALFA_KPIR", "DELETE FROM dokumenty; INSERT INTO dokumenty VALUES ('FV/3')")
        Assert.Equal({"FV/3"}, Documents())
        Assert.Equal(0, cloud.RestoreDatabase("ALFA", CloudInterface.eDatabaseType.eKsiega, file))

        Assert.Equal(before, Documents())
        ' The backup's file is ALFA_KPIR's, so restoring it into BETA's database moves it to BETA_MAG's file.
        Assert.Equal(0, cloud.RestoreDatabase("BETA", CloudInterface.eDatabaseType.eMagazyn, file))
        Assert.Equal(before, Documents("BETA_MAG"))
        ' The source database still holds its rows, so the restore into the other company's
        ' database did not touch it.
        Assert.Equal(before, Documents())
    End Sub

    <Fact>
    Public Sub CompanyNameWithQuoteFindsItsDatabase()
        Dim file As String = BackupFile()

        ' The company's name contains a quote and its ledger column holds the database name padded
        ' with spaces. Success means both resolve to the existing database.
        Assert.Equal(0, New CloudInterface().BackupDatabase("Kowalski's", CloudInterface.eDatabaseType.eKsiega, file))

        Assert.True(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub UnknownCompanyOrMissingDatabaseGivesMinusThree()
        Dim cloud As New CloudInterface()
        Dim file As String = BackupFile()

        ' Gives -3 for a company missing from the table, for an empty database column and for a
        ' NULL one. No file is written in any of these cases.
        Assert.Equal(-3, cloud.BackupDatabase("GAMMA", CloudInterface.eDatabaseType.eKsiega, file))
        Assert.Equal(-3, cloud.BackupDatabase("ALFA", CloudInterface.eDatabaseType.eMagazyn, file))
        Assert.Equal(-3, cloud.RestoreDatabase("BETA", CloudInterface.eDatabaseType.eKadry, file))
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub BackgroundBackupReportsProgressAndCompletionAndRefusesASecondJob()
        Dim cloud As New CloudInterface()
        Dim file As String = BackupFile()
        Dim otherFile As String = BackupFile()
        Dim progress As New Concurrent.ConcurrentQueue(Of Integer)
        Dim result As Integer = Integer.MinValue
        Dim completed As New Threading.ManualResetEvent(False)
        ' A concurrent queue is used because the progress handler may run on the background
        ' worker's thread.
        AddHandler cloud.BackupProgressChanged, Sub(percentage, description) progress.Enqueue(percentage)
        AddHandler cloud.BackupCompleted,
            Sub(rc)
                result = rc
                completed.Set()
            End Sub
        Assert.True(cloud.enableBackupEvents())

        ' A job that fails to connect still completes, and the next job is taken.
        Zmienne.Password = "wrong"
        ' Returns 0 because the job is accepted. The connection failure arrives later as -2
        ' through BackupCompleted.
        Assert.Equal(0, cloud.BackupDatabaseAsync("ALFA", CloudInterface.eDatabaseType.eKsiega, file))
        Assert.True(completed.WaitOne(30000))
        Assert.Equal(-2, result)
        ' ReInit brings back the stored password, and Reset rearms the event for the next job.
        Zmienne.ReInit()
        completed.Reset()

        Assert.Equal(0, cloud.BackupDatabaseAsync("ALFA", CloudInterface.eDatabaseType.eKsiega, file))
        ' While the first job runs, both a restore and a second backup are refused with -1, and
        ' otherFile is never written.
        Assert.Equal(-1, cloud.RestoreDatabaseAsync("BETA", CloudInterface.eDatabaseType.eMagazyn, otherFile))
        Assert.Equal(-1, cloud.BackupDatabaseAsync("BETA", CloudInterface.eDatabaseType.eMagazyn, otherFile))

        Assert.True(completed.WaitOne(30000))
        Assert.Equal(0, result)
        ' Checks only that the first reported percentage is 0 and the last is 100.
        Assert.Equal(0, progress.First())
        Assert.Equal(100, progress.Last())
        Assert.True(IO.File.Exists(file))
        Assert.False(IO.File.Exists(otherFile))
    End Sub

    <Fact>
    Public Sub TestServerTellsFailureMissingCommonDatabaseAndSuccess()
        Assert.Equal(TestServerLogic.TestServerResult.ConnectionOKBazaOk,
                     New TestServerLogic(_server.Server, 1, SqlServerFixture.Login, SqlServerFixture.Password).TestServer())
        ' A wrong password counts as a connection failure, not as a missing database.
        Assert.Equal(TestServerLogic.TestServerResult.ConnectionFailure,
                     New TestServerLogic(_server.Server, 1, SqlServerFixture.Login, "wrong").TestServer())
        ' Pointing the common name at a database the server lacks turns a valid login into
        ' ConnectionOKBazaFailure. Finally undoes the change for later tests.
        Zmienne.CalritixCommonDatabaseName = "CalritixMissing"
        Try
            Assert.Equal(TestServerLogic.TestServerResult.ConnectionOKBazaFailure,
                         New TestServerLogic(_server.Server, 1, SqlServerFixture.Login, SqlServerFixture.Password).TestServer())
        Finally
            Zmienne.ReInit()
        End Try
    End Sub

    <Fact>
    Public Sub IsAuthorisedNeedsAServerAndALoginForSqlServerOnly()
        Dim cloud As New CloudInterface()
        Try
            ' The fixture uses Authorization 1, so an empty login is refused. With 0, integrated
            ' security, the login is ignored, but an empty server fails in both modes.
            Zmienne.Login = ""
            Assert.False(cloud.isAuthorised())
            Zmienne.Authorization = 0
            Assert.True(cloud.isAuthorised())
            Zmienne.DBServerName = ""
            Assert.False(cloud.isAuthorised())
        Finally
            Zmienne.ReInit()
        End Try
    End Sub
End Class
