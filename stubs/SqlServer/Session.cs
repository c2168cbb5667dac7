// One client connection to the SQL Server stand-in (see Program.cs): reads TDS messages, runs them
// on the SQLite file of the database named at login, and answers with TDS tokens.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServer;

sealed class Session(TcpClient client, string folder)
{
    const byte SqlBatch = 0x01, Rpc = 0x03, Login7 = 0x10, PreLogin = 0x12, Reply = 0x04;
    const ushort DoneError = 0x02, DoneCount = 0x10;
    const int PacketSize = 4096;
    // SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-insensitive flags, sort id 52.
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];

    readonly NetworkStream stream = client.GetStream();
    SqliteConnection? db;
    byte packetId;

    public void Run()
    {
        try
        {
            while (ReadMessage() is (byte type, byte[] data))
            {
                try
                {
                    switch (type)
                    {
                        case PreLogin: Send(PreLoginAnswer()); break;
                        case Login7: Send(Login(data)); break;
                        case SqlBatch: Send(Execute(Unicode(data, (int)BinaryPrimitives.ReadUInt32LittleEndian(data), data.Length), [], 0xFD)); break;
                        case Rpc: Send(Call(data)); break;
                        default: throw new NotSupportedException($"TDS message type 0x{type:X2}");
                    }
                }
                catch (Exception ex) when (ex is not IOException)
                {
                    var answer = new TokenWriter();
                    // The error number is SQLite's result code and the message is SQLite's own
                    // text, unlike SQL Server, which sends its own error numbers and messages.
                    answer.Error(ex is SqliteException sqlite ? sqlite.SqliteErrorCode : 0, ex.Message);
                    Send(answer.Done(0xFD, DoneError, 0));
                }
            }
        }
        catch (IOException) { }
        finally
        {
            db?.Dispose();
            client.Dispose();
        }
    }

    /// <summary>Reads the packets of one message; null when the client has gone.</summary>
    (byte type, byte[] data)? ReadMessage()
    {
        var data = new MemoryStream();
        var header = new byte[8];
        byte type;
        do
        {
            if (!ReadExactly(header)) return null;
            type = header[0];
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExactly(body)) return null;
            data.Write(body);
        } while ((header[1] & 0x01) == 0);
        return (type, data.ToArray());
    }

    bool ReadExactly(byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    void Send(byte[] data)
    {
        for (int offset = 0; offset < data.Length;)
        {
            int size = Math.Min(PacketSize - 8, data.Length - offset);
            var packet = new byte[size + 8];
            packet[0] = Reply;
            packet[1] = (byte)(offset + size == data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)packet.Length);
            packet[6] = ++packetId;
            Array.Copy(data, offset, packet, 8, size);
            stream.Write(packet);
            offset += size;
        }
    }

    /// <summary>Version 11.0, encryption not supported (so the client stays in plain TCP), no MARS.</summary>
    static byte[] PreLoginAnswer()
    {
        byte[] options = [0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF];
        return [.. options, 11, 0, 0, 0, 0, 0, 0x02, 0x00, 0x00];
    }

    /// <summary>Accepts any login and opens the SQLite file of the database that it names.</summary>
    byte[] Login(byte[] data)
    {
        int offset = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(68));
        int length = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(70));
        string name = length == 0 ? "master" : Unicode(data, offset, offset + length * 2);
        // A database that does not exist is created here as an empty NAME.db file, unlike SQL
        // Server, which fails the login for a database it does not have.
        db = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = Path.Combine(folder, name + ".db") }.ToString());
        db.Open();

        var answer = new TokenWriter();
        answer.EnvChange(1, w => { w.BVarChar(name); w.BVarChar("master"); });
        answer.EnvChange(7, w => { w.Byte((byte)Collation.Length); w.Bytes(Collation); w.Byte(0); });
        answer.Token(0xAD, w =>
        {
            w.Byte(1);                       // T-SQL
            w.Bytes([0x74, 0x00, 0x00, 0x04]); // TDS 7.4
            w.BVarChar("SQL Server stand-in");
            w.Bytes([11, 0, 0, 0]);
        });
        return answer.Done(0xFD, 0, 0);
    }

    /// <summary>An RPC: sp_executesql (ProcID 10) with @stmt, @params and the named values.</summary>
    byte[] Call(byte[] data)
    {
        var reader = new TdsReader(data, (int)BinaryPrimitives.ReadUInt32LittleEndian(data));
        int nameLength = reader.UInt16();
        // Any stored procedure other than sp_executesql gets an error reply here, while SQL Server
        // runs whichever procedure is named.
        if (nameLength != 0xFFFF || reader.UInt16() != 10)
            throw new NotSupportedException("Only sp_executesql is served.");
        reader.UInt16(); // option flags
        var parameters = new List<(string name, object value)>();
        while (!reader.End)
        {
            string name = reader.BVarChar();
            reader.Byte(); // status flags
            parameters.Add((name, reader.Value()));
        }
        return Execute((string)parameters[0].value, parameters.Skip(2), 0xFE);
    }

    /// <summary>Runs the statement; the reply ends with the given DONE token and the row count.</summary>
    byte[] Execute(string sql, IEnumerable<(string name, object value)> parameters, byte doneToken)
    {
        if (db == null) throw new InvalidOperationException("Not logged in.");
        using var command = db.CreateCommand();
        // The T-SQL is rewritten by Rules and then run by SQLite, so only syntax that the rewrite
        // and SQLite both accept works, unlike on SQL Server.
        command.CommandText = Rewrite(sql);
        foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value);
        // Every statement runs through ExecuteNonQuery, so a SELECT gets back only a DONE with a
        // count and no columns or rows, unlike SQL Server, which returns the result set.
        return new TokenWriter().Done(doneToken, DoneCount, command.ExecuteNonQuery());
    }

    static readonly (Regex pattern, string replacement)[] Rules =
    [
        (new(@"\[dbo\]\.", RegexOptions.IgnoreCase), ""),
        (new(@"\s*ON \[PRIMARY\]", RegexOptions.IgnoreCase), ""),
        (new(@"\bNONCLUSTERED\s+", RegexOptions.IgnoreCase), ""),
        (new(@"\[int\] IDENTITY\(1,1\) NOT NULL", RegexOptions.IgnoreCase), "INTEGER PRIMARY KEY AUTOINCREMENT"),
        (new(@"COLLATE SQL_Latin1_General_CP1_CI_AS", RegexOptions.IgnoreCase), "COLLATE NOCASE"),
        (new(@"\bINSERT\s+\[", RegexOptions.IgnoreCase), "INSERT INTO ["),
        (new(@"\(select top (\d+) ([^()]*)\)", RegexOptions.IgnoreCase), "(select $2 limit $1)"),
    ];

    /// <summary>Turns the project's SQL Server statements into ones that SQLite takes.</summary>
    static string Rewrite(string sql)
    {
        foreach (var (pattern, replacement) in Rules) sql = pattern.Replace(sql, replacement);
        return sql;
    }

    static string Unicode(byte[] data, int start, int end) => Encoding.Unicode.GetString(data, start, end - start);
}

/// <summary>Reads RPC parameters: names, TYPE_INFO and values of the types that SqlClient sends here.</summary>
sealed class TdsReader(byte[] data, int position)
{
    public bool End => position >= data.Length;
    public byte Byte() => data[position++];
    public ushort UInt16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(position)); position += 2; return v; }
    byte[] Bytes(int count) { var v = data.AsSpan(position, count).ToArray(); position += count; return v; }
    public string BVarChar() => Encoding.Unicode.GetString(Bytes(Byte() * 2));

    public object Value()
    {
        byte type = Byte();
        switch (type)
        {
            case 0xE7: // NVARCHAR
                ushort max = UInt16();
                Bytes(5); // collation
                var text = max == 0xFFFF ? Plp() : Short();
                return text == null ? DBNull.Value : Encoding.Unicode.GetString(text);
            case 0xAD: // BIGBINARY
            case 0xA5: // BIGVARBINARY
                return (UInt16() == 0xFFFF ? Plp() : Short()) ?? (object)DBNull.Value;
            case 0x26: // INTN
            case 0x68: // BITN
            case 0x6F: // DATETIMN
                Byte(); // maximum length
                int length = Byte();
                if (length == 0) return DBNull.Value;
                var bytes = Bytes(length);
                if (type == 0x6F)
                    return new DateTime(1900, 1, 1)
                        .AddDays(BinaryPrimitives.ReadInt32LittleEndian(bytes))
                        .AddMilliseconds(Math.Round(BinaryPrimitives.ReadUInt32LittleEndian(bytes.AsSpan(4)) * 10 / 3.0))
                        .ToString("yyyy-MM-dd HH:mm:ss.fff");
                return length switch
                {
                    1 => (long)bytes[0],
                    2 => (long)BinaryPrimitives.ReadInt16LittleEndian(bytes),
                    4 => (long)BinaryPrimitives.ReadInt32LittleEndian(bytes),
                    _ => BinaryPrimitives.ReadInt64LittleEndian(bytes),
                };
            default:
                throw new NotSupportedException($"Parameter type 0x{type:X2}");
        }
    }

    /// <summary>A value with a 2-byte length; 0xFFFF is NULL.</summary>
    byte[]? Short()
    {
        ushort length = UInt16();
        return length == 0xFFFF ? null : Bytes(length);
    }

    /// <summary>A PLP value: an 8-byte total length (all ones is NULL), then chunks up to a 0 length.</summary>
    byte[]? Plp()
    {
        if (BinaryPrimitives.ReadUInt64LittleEndian(Bytes(8)) == ulong.MaxValue) return null;
        var value = new MemoryStream();
        for (int chunk; (chunk = (int)BinaryPrimitives.ReadUInt32LittleEndian(Bytes(4))) != 0;)
            value.Write(Bytes(chunk));
        return value.ToArray();
    }
}

/// <summary>Builds the tokens of a reply.</summary>
sealed class TokenWriter
{
    readonly MemoryStream buffer = new();

    public void Byte(byte value) => buffer.WriteByte(value);
    public void Bytes(byte[] value) => buffer.Write(value);
    void UInt16(int value) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, (ushort)value); buffer.Write(b); }
    void Int32(int value) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, value); buffer.Write(b); }
    public void BVarChar(string value) { Byte((byte)value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }

    /// <summary>A token with a 2-byte length before its body.</summary>
    public void Token(byte token, Action<TokenWriter> body)
    {
        var inner = new TokenWriter();
        body(inner);
        Byte(token);
        UInt16((int)inner.buffer.Length);
        Bytes(inner.buffer.ToArray());
    }

    public void EnvChange(byte type, Action<TokenWriter> values) => Token(0xE3, w => { w.Byte(type); values(w); });

    /// <summary>An ERROR token of class 16, so that SqlClient throws SqlException with the message.</summary>
    public void Error(int number, string message) => Token(0xAA, w =>
    {
        w.Int32(number);
        w.Byte(1);  // state
        w.Byte(16); // class
        w.UInt16(message.Length);
        w.Bytes(Encoding.Unicode.GetBytes(message));
        w.BVarChar("stand-in");
        w.BVarChar("");
        w.Int32(1);
    });

    /// <summary>DONE (0xFD) or DONEPROC (0xFE) with its status and row count; the reply is complete.</summary>
    public byte[] Done(byte token, ushort status, long count)
    {
        Byte(token);
        UInt16(status);
        UInt16(0);
        Span<byte> b = stackalloc byte[8];
        BinaryPrimitives.WriteInt64LittleEndian(b, count);
        buffer.Write(b);
        return buffer.ToArray();
    }
}
