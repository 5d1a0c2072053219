''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer, built by the solution) on a free port with a
''' new data folder, makes the common database with companies and two company databases through
''' it, and stores its settings as the user's for the tests; the user's own come back at the end.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public Const Login As String = "sa"
    Public Const Password As String = "Test!123"
    Public ReadOnly Server As String
    ''' <summary>
    ''' Each fixture gets its own temporary folder, which Dispose deletes with everything in it.
    ''' </summary>
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "calritix-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _process As Process
    ''' <summary>
    ''' Read when the fields are initialised, before the constructor's UseSettings overwrites the
    ''' key, so Dispose can put the user's own settings back.
    ''' </summary>
    Private ReadOnly _userSettings As CalritixRegistry.structSettings = CalritixRegistry.GetSettings()

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test binaries towards the drive root until a folder containing "stubs"
        ' is found. The same root is used later to locate firmy.sql.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' Picks the most recently written build when several outputs exist.
        Dim standIn As String = Directory.GetFiles(Path.Combine(root, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).
            OrderByDescending(Function(f) File.GetLastWriteTime(f)).First()

        Directory.CreateDirectory(DataFolder)
        For Each database As String In {"CalritixCommon", "ALFA_KPIR", "BETA_MAG"}
            File.WriteAllBytes(Path.Combine(DataFolder, database & ".db"), New Byte() {})
        Next
        ' Port 0 lets the operating system choose a free port. It is read and the listener
        ' released so the server can bind that port, and Server takes the "host,port" form.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Server = "127.0.0.1," & port

        ' Paths are quoted so spaces in them survive as single arguments.
        Dim start As New ProcessStartInfo("dotnet", """" & standIn & """ " & port & " """ & DataFolder & """ " & Login & " " & Password) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        _process = Process.Start(start)
        ' Blocks until the server prints its first line, so no query is sent before it answers.
        _process.StandardOutput.ReadLine()

        Execute("CalritixCommon", File.ReadAllText(Path.Combine(root, "001_CalritixArchiwizacja", "src", "firmy.sql")))
        ' The quote in the name is doubled for the SQL literal. The rows mix NULL, empty and
        ' space-padded database names for the lookup tests.
        Execute("CalritixCommon", "INSERT INTO firmy (nazwa, opis, baza_firma, baza_kadry, baza_kpir, baza_magazyn) VALUES " &
                "('ALFA', 'Alfa sp. z o.o.', 'ALFA_F', 'ALFA_K', 'ALFA_KPIR', ''), ('BETA', NULL, 'BETA_F', NULL, NULL, 'BETA_MAG'), " &
                "('Kowalski''s', '', NULL, NULL, ' ALFA_KPIR ', NULL)")
        Execute("ALFA_KPIR", "CREATE TABLE dokumenty (numer varchar(20)); INSERT INTO dokumenty VALUES ('FV/1'), ('FV/2')")
        UseSettings(Server, Login, Password)
    End Sub

    ''' <summary>
    ''' Stores the settings as the dialog would and has the library read them again.
    ''' </summary>
    Public Sub UseSettings(ByVal serverName As String, ByVal userLogin As String, ByVal userPassword As String)
        CalritixRegistry.SaveSettings(New CalritixRegistry.structSettings With {
            .ServerName = serverName, .CommonDbName = "CalritixCommon", .Authorization = 1, .Login = userLogin, .Password = userPassword})
        Zmienne.ReInit()
    End Sub

    Public Function Execute(ByVal database As String, ByVal sql As String) As Integer
        ' Both helpers always connect with SQL login using the fixture's credentials, whatever the
        ' registry currently holds.
        Return ADONET.ExecuteQuery(ADONET.BuildConnection(Server, database, True, Login, Password), sql)
    End Function

    Public Function Query(ByVal database As String, ByVal sql As String) As DataTable
        Return ADONET.GetQuery(ADONET.BuildConnection(Server, database, True, Login, Password), sql, True)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Settings go back first. The process is then killed and awaited so its files are released
        ' before the folder is deleted.
        CalritixRegistry.SaveSettings(_userSettings)
        _process.Kill()
        _process.WaitForExit()
        Directory.Delete(DataFolder, True)
    End Sub
End Class
