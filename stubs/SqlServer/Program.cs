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

    /// <summary>Opens master with the in-memory schema sys that holds sys.master_files.</summary>
    public static SqliteConnection OpenMaster(string file)
    {
        var master = Open(file, SqliteOpenMode.ReadWrite);
        using var command = master.CreateCommand();
        command.CommandText = "ATTACH DATABASE ':memory:' AS sys";
        command.ExecuteNonQuery();
        return master;
    }

    /// <summary>
    /// Fills master's temporary sysdatabases table and sys.master_files with one row for each
    /// database file, which is its data file of the same logical name.
    /// </summary>
    public void FillSysDatabases(SqliteConnection master)
    {
        using var command = master.CreateCommand();
        command.CommandText = "CREATE TEMP TABLE IF NOT EXISTS sysdatabases (name TEXT, dbid INTEGER, filename TEXT); DELETE FROM temp.sysdatabases;" +
            "CREATE TABLE IF NOT EXISTS sys.master_files (database_id INTEGER, name TEXT, physical_name TEXT, type INTEGER); DELETE FROM sys.master_files;";
        command.ExecuteNonQuery();
        command.CommandText = "INSERT INTO temp.sysdatabases (name, dbid, filename) VALUES ($name, $dbid, $filename);" +
            "INSERT INTO sys.master_files (database_id, name, physical_name, type) VALUES ($dbid, $name, $filename, 0)";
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

    [GeneratedRegex(@"^\s*RESTORE\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+FROM\s+DISK\s*=\s*'((?:[^']|'')*)'(?:\s+WITH\s+REPLACE(?:\s*,\s*MOVE\s+'((?:[^']|'')*)'\s+TO\s+'((?:[^']|'')*)')*)?\s*;?\s*$", RegexOptions.IgnoreCase)]
    private static partial Regex RestoreStatement();

    [GeneratedRegex(@"^\s*RESTORE\s+FILELISTONLY\s+FROM\s+DISK\s*=\s*'((?:[^']|'')*)'\s*;?\s*$", RegexOptions.IgnoreCase)]
    private static partial Regex FileListStatement();

    /// <summary>The files of a backup, as RESTORE FILELISTONLY lists them; Type D is a data file.</summary>
    public const string FileListQuery = "SELECT LogicalName, PhysicalName, Type FROM backup_files";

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
        var moves = match.Groups[3].Captures.Zip(match.Groups[4].Captures)
            .ToDictionary(m => m.First.Value.Replace("''", "'"), m => m.Second.Value.Replace("''", "'"), StringComparer.OrdinalIgnoreCase);
        Restore(match.Groups[1].Value.Replace("]]", "]"), match.Groups[2].Value.Replace("''", "'"), moves);
        return true;
    }

    /// <summary>The backup file that a RESTORE FILELISTONLY statement reads; null when the batch is another.</summary>
    public static SqliteConnection? OpenFileList(string sql)
    {
        var match = FileListStatement().Match(sql);
        return match.Success ? OpenBackup(match.Groups[1].Value.Replace("''", "'"), out _, out _) : null;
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
            using var files = destination.CreateCommand();
            files.CommandText = "CREATE TABLE backup_files (LogicalName TEXT, PhysicalName TEXT, Type TEXT); INSERT INTO backup_files VALUES ($name, $file, 'D')";
            files.Parameters.AddWithValue("$name", Path.GetFileNameWithoutExtension(file));
            files.Parameters.AddWithValue("$file", file);
            files.ExecuteNonQuery();
        }
        catch (Exception e) when (e is IOException or UnauthorizedAccessException or SqliteException)
        {
            throw new SqlServerError(3201, $"Cannot open backup device '{path}'. {e.Message}");
        }
    }

    /// <summary>
    /// As SQL Server does, the data file goes back to the path it was backed up from unless MOVE
    /// sends it elsewhere; here that has to be the database's own file in the data folder.
    /// </summary>
    private void Restore(string name, string path, Dictionary<string, string> moves)
    {
        using var source = OpenBackup(path, out var logicalName, out var physicalName);
        var unknown = moves.Keys.FirstOrDefault(move => !move.Equals(logicalName, StringComparison.OrdinalIgnoreCase));
        if (unknown != null)
            throw new SqlServerError(3234, $"Logical file '{unknown}' is not part of database '{name}'. Use RESTORE FILELISTONLY to list the logical file names.");
        var file = FileOf(name) ?? Path.Combine(Folder, name + ".db");
        var target = moves.GetValueOrDefault(logicalName, physicalName);
        if (!string.Equals(Path.GetFullPath(target), file, StringComparison.OrdinalIgnoreCase))
            throw new SqlServerError(3156, $"File '{logicalName}' cannot be restored to '{target}'. Use WITH MOVE to identify a valid location for the file.");
        try
        {
            using var destination = Open(file);
            source.BackupDatabase(destination);
            using var files = destination.CreateCommand();
            files.CommandText = "DROP TABLE backup_files";
            files.ExecuteNonQuery();
        }
        catch (SqliteException e)
        {
            throw new SqlServerError(3241, $"The media family on device '{path}' is incorrectly formed. {e.Message}");
        }
    }

    /// <summary>Opens a backup file read-only, with the logical name and path of its data file.</summary>
    private static SqliteConnection OpenBackup(string path, out string logicalName, out string physicalName)
    {
        if (!File.Exists(path)) throw new SqlServerError(3201, $"Cannot open backup device '{path}'. The file does not exist.");
        var backup = Open(path, SqliteOpenMode.ReadOnly);
        try
        {
            using var files = backup.CreateCommand();
            files.CommandText = FileListQuery;
            using var reader = files.ExecuteReader();
            reader.Read();
            (logicalName, physicalName) = (reader.GetString(0), reader.GetString(1));
            return backup;
        }
        catch (SqliteException e)
        {
            backup.Dispose();
            throw new SqlServerError(3241, $"The media family on device '{path}' is incorrectly formed. {e.Message}");
        }
    }
}
