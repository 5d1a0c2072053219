// Part of the SQL Server stand-in: one client connection, spoken in TDS 7.4 (PRELOGIN without
// encryption, LOGIN7 with a SQL Server login, SQL batches, result sets, row counts and errors).
using System.Buffers.Binary;
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

sealed class TdsSession(TcpClient client, Databases databases, string login, string password)
{
    private const byte PreLogin = 0x12, Login7 = 0x10, SqlBatch = 0x01, Attention = 0x06, Reply = 0x04;
    private const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
    private const ushort SelectCommand = 0xC1, ChangeCommand = 0xC3;
    private static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];

    private readonly NetworkStream _stream = client.GetStream();
    private int _packetSize = 4096, _agreedPacketSize = 4096;
    private SqliteConnection? _database;
    private bool _isMaster;

    public void Serve()
    {
        try
        {
            while (ReadMessage() is var (type, payload))
            {
                var reply = new TokenWriter();
                switch (type)
                {
                    case PreLogin: WritePreLogin(reply); break;
                    case Login7: WriteLogin(reply, payload); break;
                    case SqlBatch: WriteBatch(reply, payload); break;
                    // Attention is only acknowledged. Each batch runs to its end before the next
                    // message is read, so there is nothing to cancel, unlike SQL Server.
                    case Attention: reply.Done(DoneAttention, 0, 0); break;
                    // Any other message type gets error 50000, including the RPC requests that
                    // SqlClient sends for commands with parameters. SQL Server would run them.
                    default:
                        reply.Error(new SqlServerError(50000, $"TDS message type {type} is not supported by the stand-in."));
                        reply.Done(DoneError, 0, 0);
                        break;
                }
                Send(reply.ToArray());
                _packetSize = _agreedPacketSize;
            }
        }
        catch (IOException)
        {
        }
        finally
        {
            _database?.Dispose();
            client.Dispose();
        }
    }

    /// <summary>Reads one message, packet after packet up to the end-of-message status; null at end of stream.</summary>
    private (byte Type, byte[] Payload)? ReadMessage()
    {
        var payload = new MemoryStream();
        var header = new byte[8];
        while (true)
        {
            if (!ReadExactly(header)) return null;
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExactly(body)) return null;
            payload.Write(body);
            if ((header[1] & 0x01) != 0) return (header[0], payload.ToArray());
        }
    }

    private bool ReadExactly(byte[] buffer)
    {
        try
        {
            _stream.ReadExactly(buffer);
            return true;
        }
        catch (EndOfStreamException)
        {
            return false;
        }
    }

    private void Send(byte[] data)
    {
        var packetId = 1;
        var offset = 0;
        do
        {
            var length = Math.Min(_packetSize - 8, data.Length - offset);
            var packet = new byte[length + 8];
            packet[0] = Reply;
            packet[1] = (byte)(offset + length == data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)packet.Length);
            packet[6] = (byte)packetId++;
            Array.Copy(data, offset, packet, 8, length);
            _stream.Write(packet);
            offset += length;
        } while (offset < data.Length);
    }

    /// <summary>Version, encryption not supported, instance matched, no thread id, no MARS.</summary>
    private static void WritePreLogin(TokenWriter reply)
    {
        // No TLS handshake ever follows, so the login and all later traffic stay unencrypted,
        // where SQL Server would encrypt at least the login.
        byte[][] options = [[15, 0, 0x07, 0xD0, 0, 0], [0x02], [0x00], [], [0x00]];
        var offset = options.Length * 5 + 1;
        for (var token = 0; token < options.Length; token++)
        {
            reply.Byte((byte)token);
            reply.UInt16BigEndian((ushort)offset);
            reply.UInt16BigEndian((ushort)options[token].Length);
            offset += options[token].Length;
        }
        reply.Byte(0xFF);
        foreach (var option in options) reply.Bytes(option);
    }

    private void WriteLogin(TokenWriter reply, byte[] payload)
    {
        string Field(int at, bool isPassword = false)
        {
            var offset = BinaryPrimitives.ReadUInt16LittleEndian(payload.AsSpan(at));
            var bytes = payload.AsSpan(offset, BinaryPrimitives.ReadUInt16LittleEndian(payload.AsSpan(at + 2)) * 2).ToArray();
            if (isPassword)
                for (var i = 0; i < bytes.Length; i++)
                {
                    var b = bytes[i] ^ 0xA5;
                    bytes[i] = (byte)(((b & 0x0F) << 4) | (b >> 4));
                }
            return Encoding.Unicode.GetString(bytes);
        }

        var user = Field(40);
        // An empty database name falls back to master, where SQL Server would use the login's
        // default database.
        var catalog = Field(68) is { Length: > 0 } name ? name : "master";
        try
        {
            // Only the one login given on the command line exists. There are no other logins,
            // users or permissions.
            if (!string.Equals(user, login, StringComparison.OrdinalIgnoreCase) || Field(44, true) != password)
                throw new SqlServerError(18456, $"Login failed for user '{user}'.", 14);
            var file = databases.FileOf(catalog)
                ?? throw new SqlServerError(4060, $"Cannot open database \"{catalog}\" requested by the login. The login failed.", 11);
            _isMaster = catalog.Equals("master", StringComparison.OrdinalIgnoreCase);
            _database = _isMaster ? Databases.OpenMaster(file) : Databases.Open(file, SqliteOpenMode.ReadWrite);
        }
        catch (SqlServerError error)
        {
            reply.Error(error);
            reply.Done(DoneError, 0, 0);
            return;
        }

        reply.EnvChange(1, catalog, "master");
        reply.Byte(0xE3);
        reply.UInt16((ushort)(3 + Collation.Length));
        reply.Byte(7);
        reply.Byte((byte)Collation.Length);
        reply.Bytes(Collation);
        reply.Byte(0);
        var programName = "SQL Server stand-in";
        reply.Byte(0xAD);
        reply.UInt16((ushort)(1 + 4 + 1 + programName.Length * 2 + 4));
        reply.Byte(1);
        reply.Bytes([0x74, 0x00, 0x00, 0x04]);
        reply.BVarChar(programName);
        reply.Bytes([15, 0, 0x07, 0xD0]);
        var size = BinaryPrimitives.ReadInt32LittleEndian(payload.AsSpan(8));
        if (size is > 512 and <= 32767)
        {
            reply.EnvChange(4, size.ToString(CultureInfo.InvariantCulture), "4096");
            _agreedPacketSize = size;
        }
        reply.Done(0, 0, 0);
    }

    /// <summary>
    /// BACKUP and RESTORE are carried out here, RESTORE FILELISTONLY reads the backup file; any
    /// other batch runs in SQLite.
    /// </summary>
    private void WriteBatch(TokenWriter reply, byte[] payload)
    {
        var headersLength = BinaryPrimitives.ReadInt32LittleEndian(payload);
        var sql = Encoding.Unicode.GetString(payload, headersLength, payload.Length - headersLength);
        try
        {
            if (_database == null) throw new SqlServerError(18456, "Login failed.", 14);
            if (databases.TryBackupOrRestore(sql))
            {
                reply.Done(0, 0, 0);
                return;
            }
            using var fileList = Databases.OpenFileList(sql);
            // sysdatabases and sys.master_files are rebuilt from the data folder's files before
            // every batch on master, instead of being kept as SQL Server keeps them.
            if (fileList == null && _isMaster) databases.FillSysDatabases(_database);
            using var command = (fileList ?? _database).CreateCommand();
            // The batch text goes to SQLite unchanged, so only statements in SQLite's own dialect
            // run. T-SQL-only syntax fails with SQLite's message as error 50000.
            command.CommandText = fileList == null ? sql : Databases.FileListQuery;
            using var reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount > 0) WriteResultSet(reply, reader);
            } while (reader.NextResult());
            var affected = reader.RecordsAffected;
            reply.Done(affected >= 0 ? DoneCount : (ushort)0, ChangeCommand, Math.Max(affected, 0));
        }
        catch (Exception e) when (e is SqlServerError or SqliteException or InvalidOperationException)
        {
            reply.Error(e as SqlServerError ?? new SqlServerError(50000, e.Message));
            reply.Done(DoneError, 0, 0);
        }
    }

    private enum Kind { Integer, Real, Text, Blob }

    /// <summary>
    /// Each column gets one TDS type from its values (bigint, float, nvarchar(max) or
    /// varbinary(max)); a column of NULLs only takes it from its declared type.
    /// </summary>
    private static void WriteResultSet(TokenWriter reply, SqliteDataReader reader)
    {
        var rows = new List<object?[]>();
        while (reader.Read())
        {
            var row = new object?[reader.FieldCount];
            for (var i = 0; i < row.Length; i++) row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
            rows.Add(row);
        }

        var kinds = new Kind[reader.FieldCount];
        for (var i = 0; i < kinds.Length; i++)
        {
            var values = rows.Select(r => r[i]).Where(v => v != null).ToList();
            var declared = (reader.GetDataTypeName(i) ?? "").ToUpperInvariant();
            kinds[i] = values.Count == 0
                ? declared.Contains("INT") ? Kind.Integer : declared.Contains("REAL") || declared.Contains("FLOA") || declared.Contains("DOUB") ? Kind.Real : Kind.Text
                : values.All(v => v is long) ? Kind.Integer
                : values.All(v => v is long or double) ? Kind.Real
                : values.All(v => v is byte[]) ? Kind.Blob : Kind.Text;
        }

        reply.Byte(0x81);
        reply.UInt16((ushort)kinds.Length);
        for (var i = 0; i < kinds.Length; i++)
        {
            reply.Bytes([0, 0, 0, 0, 0x01, 0x00]);
            switch (kinds[i])
            {
                case Kind.Integer: reply.Bytes([0x26, 8]); break;
                case Kind.Real: reply.Bytes([0x6D, 8]); break;
                case Kind.Text: reply.Bytes([0xE7, 0xFF, 0xFF]); reply.Bytes(Collation); break;
                case Kind.Blob: reply.Bytes([0xA5, 0xFF, 0xFF]); break;
            }
            reply.BVarChar(reader.GetName(i));
        }

        foreach (var row in rows)
        {
            reply.Byte(0xD1);
            for (var i = 0; i < row.Length; i++)
            {
                var value = row[i];
                switch (kinds[i])
                {
                    case Kind.Integer or Kind.Real when value == null: reply.Byte(0); break;
                    case Kind.Integer: reply.Byte(8); reply.Bytes(BitConverter.GetBytes((long)value!)); break;
                    case Kind.Real: reply.Byte(8); reply.Bytes(BitConverter.GetBytes(Convert.ToDouble(value, CultureInfo.InvariantCulture))); break;
                    default:
                        reply.PartlyLengthPrefixed(value switch
                        {
                            null => null,
                            byte[] bytes when kinds[i] == Kind.Blob => bytes,
                            byte[] bytes => Encoding.Unicode.GetBytes(Convert.ToHexString(bytes)),
                            _ => Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)!),
                        });
                        break;
                }
            }
        }
        reply.Done(DoneMore | DoneCount, SelectCommand, rows.Count);
    }
}

/// <summary>Little-endian token stream of one reply.</summary>
sealed class TokenWriter
{
    private readonly MemoryStream _buffer = new();

    public byte[] ToArray() => _buffer.ToArray();
    public void Byte(byte value) => _buffer.WriteByte(value);
    public void Bytes(ReadOnlySpan<byte> value) => _buffer.Write(value);

    public void UInt16(ushort value)
    {
        Span<byte> bytes = stackalloc byte[2];
        BinaryPrimitives.WriteUInt16LittleEndian(bytes, value);
        Bytes(bytes);
    }

    public void UInt16BigEndian(ushort value)
    {
        Span<byte> bytes = stackalloc byte[2];
        BinaryPrimitives.WriteUInt16BigEndian(bytes, value);
        Bytes(bytes);
    }

    public void BVarChar(string value)
    {
        Byte((byte)value.Length);
        Bytes(Encoding.Unicode.GetBytes(value));
    }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        Byte(0xE3);
        UInt16((ushort)(3 + (newValue.Length + oldValue.Length) * 2));
        Byte(type);
        BVarChar(newValue);
        BVarChar(oldValue);
    }

    public void Done(ushort status, ushort command, long rowCount)
    {
        Byte(0xFD);
        UInt16(status);
        UInt16(command);
        Bytes(BitConverter.GetBytes(rowCount));
    }

    public void Error(SqlServerError error)
    {
        const string serverName = "stand-in";
        Byte(0xAA);
        UInt16((ushort)(4 + 1 + 1 + 2 + error.Message.Length * 2 + 1 + serverName.Length * 2 + 1 + 4));
        Bytes(BitConverter.GetBytes(error.Number));
        // The state is always 1, the server name is fixed, and the line number that closes the
        // token is always 1, where SQL Server gives the failing statement's line.
        Byte(1);
        Byte(error.Severity);
        UInt16((ushort)error.Message.Length);
        Bytes(Encoding.Unicode.GetBytes(error.Message));
        BVarChar(serverName);
        Byte(0);
        Bytes(BitConverter.GetBytes(1));
    }

    /// <summary>A value of a (max) type: total length, one chunk and the terminator; NULL as all ones.</summary>
    public void PartlyLengthPrefixed(byte[]? value)
    {
        Bytes(BitConverter.GetBytes(value == null ? ulong.MaxValue : (ulong)value.Length));
        if (value == null) return;
        if (value.Length > 0)
        {
            Bytes(BitConverter.GetBytes(value.Length));
            Bytes(value);
        }
        Bytes(BitConverter.GetBytes(0));
    }
}
