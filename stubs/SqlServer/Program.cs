// Stand-in for Microsoft SQL Server, which can't be had on this machine. It speaks enough TDS 7.4
// for System.Data.SqlClient (as Mono runs it) to log in with one SQL Server login, run batches,
// and back up and restore databases. Each database is one SQLite file <name>.db in the data folder.
// Usage: SqlServer <port> <data folder> <login> <password>   (listens on 127.0.0.1 only)
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

if (args.Length != 4 || !int.TryParse(args[0], out var port))
{
    Console.Error.WriteLine("Usage: SqlServer <port> <data folder> <login> <password>");
    return 2;
}

var databases = new Databases(args[1]);
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {databases.Folder}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new TdsSession(client, databases, args[2], args[3]).Serve());
}

/// <summary>An error that goes to the client as an ERROR token with SQL Server's number.</summary>
sealed class SqlServerError(int number, string message, byte severity = 16) : Exception(message)
{
    public int Number { get; } = number;
    public byte Severity { get; } = severity;
}

/// <summary>The databases of the data folder, one SQLite file each; master is always there.</summary>
sealed partial class Databases
{
    public string Folder { get; }

    public Databases(string folder)
    {
        Folder = Path.GetFullPath(folder);
        Directory.CreateDirectory(Folder);
        if (FileOf("master") == null) File.WriteAllBytes(Path.Combine(Folder, "master.db"), []);
    }

    /// <summary>The file of a database, its name compared case-insensitively; null when missing.</summary>
    public string? FileOf(string name) =>
        Directory.GetFiles(Folder, "*.db").FirstOrDefault(f => string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));

    public static SqliteConnection Open(string file, SqliteOpenMode mode = SqliteOpenMode.ReadWriteCreate)
    {
        var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Mode = mode, Pooling = false }.ToString());
        connection.Open();
        return connection;
    }

    /// <summary>Fills master's temporary sysdatabases table with one row for each database file.</summary>
    public void FillSysDatabases(SqliteConnection master)
    {
        using var command = master.CreateCommand();
        command.CommandText = "CREATE TEMP TABLE IF NOT EXISTS sysdatabases (name TEXT, dbid INTEGER, filename TEXT); DELETE FROM temp.sysdatabases;";
        command.ExecuteNonQuery();
        command.CommandText = "INSERT INTO temp.sysdatabases (name, dbid, filename) VALUES ($name, $dbid, $filename)";
        var dbid = 0;
        foreach (var file in Directory.GetFiles(Folder, "*.db").OrderBy(f => f, StringComparer.Ordinal))
        {
            command.Parameters.Clear();
            command.Parameters.AddWithValue("$name", Path.GetFileNameWithoutExtension(file));
            command.Parameters.AddWithValue("$dbid", ++dbid);
            command.Parameters.AddWithValue("$filename", file);
            command.ExecuteNonQuery();
        }
    }

    [GeneratedRegex(@"^\s*BACKUP\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+TO\s+DISK\s*=\s*'((?:[^']|'')*)'\s*;?\s*$", RegexOptions.IgnoreCase)]
    private static partial Regex BackupStatement();

    [GeneratedRegex(@"^\s*RESTORE\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+FROM\s+DISK\s*=\s*'((?:[^']|'')*)'(\s+WITH\s+REPLACE)?\s*;?\s*$", RegexOptions.IgnoreCase)]
    private static partial Regex RestoreStatement();

    /// <summary>Carries out a BACKUP or RESTORE statement; false when the batch is neither.</summary>
    public bool TryBackupOrRestore(string sql)
    {
        var match = BackupStatement().Match(sql);
        if (match.Success)
        {
            Backup(match.Groups[1].Value.Replace("]]", "]"), match.Groups[2].Value.Replace("''", "'"));
            return true;
        }
        match = RestoreStatement().Match(sql);
        if (!match.Success) return false;
        Restore(match.Groups[1].Value.Replace("]]", "]"), match.Groups[2].Value.Replace("''", "'"));
        return true;
    }

    private void Backup(string name, string path)
    {
        var file = FileOf(name) ?? throw new SqlServerError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
        using var source = Open(file);
        try
        {
            File.Delete(path);
            using var destination = Open(path);
            source.BackupDatabase(destination);
        }
        catch (Exception e) when (e is IOException or UnauthorizedAccessException or SqliteException)
        {
            throw new SqlServerError(3201, $"Cannot open backup device '{path}'. {e.Message}");
        }
    }

    private void Restore(string name, string path)
    {
        if (!File.Exists(path)) throw new SqlServerError(3201, $"Cannot open backup device '{path}'. The file does not exist.");
        try
        {
            using var source = Open(path, SqliteOpenMode.ReadOnly);
            using (var check = source.CreateCommand())
            {
                check.CommandText = "PRAGMA quick_check";
                check.ExecuteScalar();
            }
            using var destination = Open(FileOf(name) ?? Path.Combine(Folder, name + ".db"));
            source.BackupDatabase(destination);
        }
        catch (SqliteException e)
        {
            throw new SqlServerError(3241, $"The media family on device '{path}' is incorrectly formed. {e.Message}");
        }
    }
}
