// SQL Server stand-in (stubs/): one client connection speaking TDS 7.4 without TLS: PRELOGIN
// (answering ENCRYPT_NOT_SUP), LOGIN7 (any login), SQL batches, RPC sp_executesql with typed
// parameters, and attention. Results carry COLMETADATA, browse-mode TABNAME/COLINFO (the key
// columns that SqlCommandBuilder needs), ROW, DONE and ERROR tokens.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class TdsSession
{
    const RegexOptions I = RegexOptions.IgnoreCase;

    readonly TcpClient mClient;
    readonly NetworkStream mStream;
    readonly Databases mDatabases;
    Ledger mLedger;
    int mPacketSize = 4096;
    bool mFormatOnly;
    bool mBrowse;

    public TdsSession(TcpClient client, Databases databases)
    {
        mClient = client;
        mClient.NoDelay = true;
        mStream = client.GetStream();
        mDatabases = databases;
    }

    public void Run()
    {
        try
        {
            while (ReadMessage(out byte type, out byte[] message))
            {
                var output = new Tokens();
                switch (type)
                {
                    case 0x12: Prelogin(output); break;
                    case 0x10: Login(message, output); break;
                    case 0x01: Batch(message, output); break;
                    case 0x03: Rpc(message, output); break;
                    case 0x06: output.Done(0x20, 0, 0); break;
                    default: output.Error(0, $"TDS message type {type} is not supported by the stand-in."); output.Done(0x02, 0, 0); break;
                }
                Send(output.ToArray());
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally
        {
            mLedger?.Dispose();
            mClient.Dispose();
        }
    }

    bool ReadMessage(out byte type, out byte[] message)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        type = 0;
        while (true)
        {
            if (!ReadExactly(header)) { message = null; return false; }
            type = header[0];
            var payload = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExactly(payload)) { message = null; return false; }
            body.Write(payload);
            if ((header[1] & 0x01) != 0) break;
        }
        message = body.ToArray();
        return true;
    }

    bool ReadExactly(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = mStream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    void Send(byte[] data)
    {
        int chunk = mPacketSize - 8, offset = 0;
        byte packet = 1;
        do
        {
            int length = Math.Min(chunk, data.Length - offset);
            var header = new byte[8];
            header[0] = 0x04;
            header[1] = (byte)(offset + length >= data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(2), (ushort)(length + 8));
            header[6] = packet++;
            mStream.Write(header);
            mStream.Write(data, offset, length);
            offset += length;
        } while (offset < data.Length);
    }

    static void Prelogin(Tokens output)
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS.
        byte[][] options = { new byte[] { 11, 0, 0, 0, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            output.Byte((byte)i);
            output.UInt16BE((ushort)offset);
            output.UInt16BE((ushort)options[i].Length);
            offset += options[i].Length;
        }
        output.Byte(0xFF);
        foreach (byte[] option in options) output.Bytes(option);
    }

    void Login(byte[] message, Tokens output)
    {
        mPacketSize = Math.Clamp(BitConverter.ToInt32(message, 8), 512, 32767);
        int offset = BitConverter.ToUInt16(message, 68), length = BitConverter.ToUInt16(message, 70);
        // Only the database name is read from LOGIN7. User name and password are never checked,
        // whereas SQL Server rejects bad credentials with error 18456.
        string database = length == 0 ? "master" : Encoding.Unicode.GetString(message, offset, length * 2);
        try
        {
            mLedger = mDatabases.Open(database);
        }
        catch (SqlError e)
        {
            output.Error(e.Number, e.Message, 14);
            output.Done(0x02, 0, 0);
            return;
        }
        output.EnvChange(1, database, "master");
        output.Byte(0xE3); output.UInt16(8); output.Byte(7); output.Byte(5); output.Bytes(Tokens.Collation); output.Byte(0);
        // LOGINACK: SQL interface, TDS 7.4, the server's name and version 11.0.
        const string name = "SQL Server stand-in";
        output.Byte(0xAD);
        output.UInt16((ushort)(1 + 4 + 1 + name.Length * 2 + 4));
        output.Byte(1);
        output.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        output.BVarChar(name);
        output.Bytes(new byte[] { 11, 0, 0, 0 });
        output.EnvChange(4, mPacketSize.ToString(), "4096");
        output.Done(0, 0, 0);
    }

    void Batch(byte[] message, Tokens output)
    {
        int start = BitConverter.ToInt32(message, 0);
        Execute(Encoding.Unicode.GetString(message, start, message.Length - start), null, output, false);
    }

    void Rpc(byte[] message, Tokens output)
    {
        var reader = new TdsReader(message, BitConverter.ToInt32(message, 0));
        ushort nameLength = reader.UInt16();
        string procedure = nameLength == 0xFFFF ? (reader.UInt16() == 10 ? "sp_executesql" : "?") : reader.Chars(nameLength);
        reader.UInt16(); // option flags
        var values = new List<KeyValuePair<string, object>>();
        while (!reader.AtEnd)
        {
            string parameter = reader.Chars(reader.Byte());
            reader.Byte(); // status flags
            values.Add(new(parameter, reader.Value()));
        }
        // Only sp_executesql is run. Any other procedure gets error 2812 here, where SQL Server
        // would run it if it existed.
        if (!procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
        {
            output.Error(2812, $"Could not find stored procedure '{procedure}'.");
            output.Done(0x02, 0, 0);
            return;
        }
        var parameters = values.Skip(2).ToDictionary(p => p.Key, p => p.Value, StringComparer.OrdinalIgnoreCase);
        Execute(values[0].Value as string ?? "", parameters, output, true);
    }

    /// <summary>Runs each statement of a batch, stopping at the first error.</summary>
    void Execute(string batch, IDictionary<string, object> parameters, Tokens output, bool inProcedure)
    {
        byte done = inProcedure ? (byte)0xFF : (byte)0xFD;
        foreach (string statement in Translator.Split(batch))
        {
            try
            {
                if (!Special(statement, output)) Statement(statement, parameters, output, done);
            }
            catch (Exception e) when (e is SqlError || e is SqliteException || e is FormatException || e is InvalidCastException || e is OverflowException)
            {
                // Errors raised by SQLite or by value conversion carry no SQL Server number, so
                // they are reported as 50000.
                output.Error(e is SqlError s ? s.Number : 50000, e.Message);
                output.Done(0x03, 0, 0, done);
                // The whole batch stops at the first error. SQL Server continues after many
                // statement-level errors, such as a constraint violation.
                break;
            }
        }
        if (inProcedure)
        {
            output.Byte(0x79); output.Int32(0);
            output.Done(0, 0, 0, 0xFE);
        }
        else output.Done(0, 0, 0);
    }

    /// <summary>Session options and database statements, which SQLite has no part in.</summary>
    bool Special(string statement, Tokens output)
    {
        Match m = Regex.Match(statement, @"^SET\s+(\w+)\s+(ON|OFF)$", I);
        if (m.Success)
        {
            bool on = m.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
            if (m.Groups[1].Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) mFormatOnly = on;
            if (m.Groups[1].Value.Equals("NO_BROWSETABLE", StringComparison.OrdinalIgnoreCase)) mBrowse = on;
            return true;
        }
        // Every other SET option is accepted and ignored in this stub, while SQL Server applies
        // it.
        if (Regex.IsMatch(statement, @"^SET\s", I)) return true;
        m = Regex.Match(statement, @"^(CREATE|DROP)\s+DATABASE\s+\[?([\w\-]+)\]?$", I);
        if (m.Success)
        {
            if (m.Groups[1].Value.Equals("CREATE", StringComparison.OrdinalIgnoreCase)) mDatabases.Create(m.Groups[2].Value);
            else mDatabases.Drop(m.Groups[2].Value);
            output.Done(0x01, 0, 0);
            return true;
        }
        m = Regex.Match(statement, @"^USE\s+\[?([\w\-]+)\]?$", I);
        if (m.Success)
        {
            Ledger ledger = mDatabases.Open(m.Groups[1].Value);
            output.EnvChange(1, ledger.Name, mLedger.Name);
            mLedger.Dispose();
            mLedger = ledger;
            output.Done(0x01, 0, 0);
            return true;
        }
        return false;
    }

    void Statement(string statement, IDictionary<string, object> parameters, Tokens output, byte done)
    {
        bool isSelect = Regex.IsMatch(statement, @"^\(*\s*SELECT\b", I);
        if (mFormatOnly && !isSelect) { output.Done(0x01, 0, 0, done); return; }
        using SqliteDataReader reader = mLedger.Execute(statement, parameters);
        if (reader.FieldCount == 0)
        {
            Match verb = Regex.Match(statement, @"^(INSERT|UPDATE|DELETE)\b", I);
            ushort command = (ushort)(verb.Success ? verb.Value.ToUpperInvariant() switch { "INSERT" => 195, "UPDATE" => 197, _ => 196 } : 0);
            output.Done((ushort)(0x01 | (verb.Success ? 0x10 : 0)), command, verb.Success ? reader.RecordsAffected : 0, done);
            return;
        }
        var rows = new List<object[]>();
        while (!mFormatOnly && reader.Read())
        {
            var raw = new object[reader.FieldCount];
            reader.GetValues(raw);
            rows.Add(raw);
        }
        List<Column> columns = mLedger.Describe(reader, statement, rows.FirstOrDefault());
        for (int i = 0; i < columns.Count; i++) columns[i].Nullable |= rows.Any(r => r[i] is DBNull);
        output.ColumnMetadata(columns);
        if (mBrowse) output.BrowseInfo(columns);
        foreach (object[] raw in rows) output.Row(columns, raw);
        output.Done(0x11, 0xC1, rows.Count, done);
    }
}
