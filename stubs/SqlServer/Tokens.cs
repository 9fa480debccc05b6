// SQL Server stand-in (stubs/): TDS token writing (results to the client) and TDS value reading
// (RPC parameters from the client).
using System.Buffers.Binary;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

public sealed class Tokens
{
    /// <summary>The day that datetime values count from.</summary>
    internal static readonly DateTime Epoch = new(1900, 1, 1);
    internal static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS
    readonly MemoryStream mData = new();

    public byte[] ToArray() => mData.ToArray();
    public void Byte(byte b) => mData.WriteByte(b);
    public void Bytes(byte[] bytes) => mData.Write(bytes);
    public void UInt16(ushort v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, v); mData.Write(b); }
    public void UInt16BE(ushort v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16BigEndian(b, v); mData.Write(b); }
    public void Int32(int v) => Bytes(BitConverter.GetBytes(v));
    public void BVarChar(string s) { Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { UInt16((ushort)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string value, string old)
    {
        Byte(0xE3);
        UInt16((ushort)(3 + value.Length * 2 + old.Length * 2));
        Byte(type);
        BVarChar(value);
        BVarChar(old);
    }

    public void Done(ushort status, ushort command, long count, byte token = 0xFD)
    {
        Byte(token);
        UInt16(status);
        UInt16(command);
        Bytes(BitConverter.GetBytes(count));
    }

    public void Error(int number, string message, byte severity = 16)
    {
        const string server = "stand-in";
        // The server name is fixed, the state is always 1, the procedure name is always empty and
        // the line number is always 1 in this stub, whereas SQL Server reports its own instance
        // name and the real state, procedure and line of the error.
        Byte(0xAA);
        UInt16((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        Int32(number);
        Byte(1);
        Byte(severity);
        UsVarChar(message);
        BVarChar(server);
        BVarChar("");
        Int32(1);
    }

    public void ColumnMetadata(List<Column> columns)
    {
        Byte(0x81);
        UInt16((ushort)columns.Count);
        foreach (Column c in columns)
        {
            Int32(0);
            // nullable, updatability "unknown" (read/write), identity
            UInt16((ushort)((c.Nullable ? 0x01 : 0) | 0x08 | (c.IsIdentity ? 0x10 : 0)));
            TypeInfo(c.Type, c.Nullable);
            BVarChar(c.Name);
        }
    }

    /// <summary>TABNAME and COLINFO: the base table and key of each column (browse mode).</summary>
    public void BrowseInfo(List<Column> columns)
    {
        List<string> tables = columns.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        var names = new Tokens();
        foreach (string table in tables) { names.Byte(1); names.UsVarChar(table); }
        Byte(0xA4); UInt16((ushort)names.mData.Length); Bytes(names.ToArray());

        var info = new Tokens();
        for (int i = 0; i < columns.Count; i++)
        {
            Column c = columns[i];
            int table = c.BaseTable == null ? 0 : tables.FindIndex(t => t.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1;
            bool renamed = table != 0 && !c.BaseColumn.Equals(c.Name, StringComparison.Ordinal);
            info.Byte((byte)(i + 1));
            info.Byte((byte)table);
            info.Byte((byte)((table == 0 ? 0x04 : 0) | (c.IsKey ? 0x08 : 0) | (renamed ? 0x20 : 0)));
            if (renamed) info.BVarChar(c.BaseColumn);
        }
        Byte(0xA5); UInt16((ushort)info.mData.Length); Bytes(info.ToArray());
    }

    static int DecimalLength(byte precision) => precision <= 9 ? 5 : precision <= 19 ? 9 : precision <= 28 ? 13 : 17;

    /// <summary>Fixed-length types for NOT NULL columns, as SQL Server sends them.</summary>
    static readonly Dictionary<Kind, byte> Fixed = new() { [Kind.Int] = 0x38, [Kind.SmallInt] = 0x34, [Kind.BigInt] = 0x7F, [Kind.Bit] = 0x32, [Kind.Money] = 0x3C, [Kind.Float] = 0x3E, [Kind.DateTime] = 0x3D };

    void TypeInfo(SqlType t, bool nullable)
    {
        if (!nullable && Fixed.TryGetValue(t.Kind, out byte type)) { Byte(type); return; }
        switch (t.Kind)
        {
            case Kind.Int: Byte(0x26); Byte(4); break;
            case Kind.SmallInt: Byte(0x26); Byte(2); break;
            case Kind.BigInt: Byte(0x26); Byte(8); break;
            case Kind.Bit: Byte(0x68); Byte(1); break;
            case Kind.Money: Byte(0x6E); Byte(8); break;
            case Kind.Decimal: Byte(0x6A); Byte((byte)DecimalLength(t.Precision)); Byte(t.Precision); Byte(t.Scale); break;
            case Kind.Float: Byte(0x6D); Byte(8); break;
            case Kind.DateTime: Byte(0x6F); Byte(8); break;
            case Kind.VarBinary: Byte(0xA5); UInt16((ushort)t.Size); break;
            // Every kind not matched above goes out as nvarchar with the one fixed collation,
            // whereas SQL Server describes char and varchar columns with their own type codes and
            // sends each column's own collation.
            default: Byte(0xE7); UInt16((ushort)(t.Size * 2)); Bytes(Collation); break;
        }
    }

    public void Row(List<Column> columns, object[] raw)
    {
        Byte(0xD1);
        for (int i = 0; i < columns.Count; i++)
        {
            var cell = new Tokens();
            cell.Value(columns[i].Type, columns[i].Type.ToClr(raw[i]));
            // A NOT NULL column's fixed-length type carries no length byte.
            bool isFixed = !columns[i].Nullable && Fixed.ContainsKey(columns[i].Type.Kind);
            Bytes(cell.ToArray()[(isFixed ? 1 : 0)..]);
        }
    }

    void Value(SqlType t, object v)
    {
        bool isNull = v is DBNull;
        switch (t.Kind)
        {
            case Kind.Int: case Kind.SmallInt: case Kind.BigInt:
                int size = t.Kind == Kind.Int ? 4 : t.Kind == Kind.SmallInt ? 2 : 8;
                if (isNull) { Byte(0); break; }
                Byte((byte)size);
                Bytes(BitConverter.GetBytes(Convert.ToInt64(v))[..size]);
                break;
            case Kind.Bit:
                if (isNull) { Byte(0); break; }
                Byte(1); Byte((bool)v ? (byte)1 : (byte)0);
                break;
            case Kind.Money:
                if (isNull) { Byte(0); break; }
                long money = (long)((decimal)v * 10000m);
                Byte(8); Int32((int)(money >> 32)); Int32((int)(money & 0xFFFFFFFF));
                break;
            case Kind.Decimal:
                if (isNull) { Byte(0); break; }
                int length = DecimalLength(t.Precision);
                decimal d = (decimal)v;
                var magnitude = new BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, t.Scale));
                byte[] bytes = new byte[length - 1];
                magnitude.ToByteArray(isUnsigned: true).CopyTo(bytes, 0);
                Byte((byte)length); Byte(d < 0 ? (byte)0 : (byte)1); Bytes(bytes);
                break;
            case Kind.Float:
                if (isNull) { Byte(0); break; }
                Byte(8); Bytes(BitConverter.GetBytes((double)v));
                break;
            case Kind.DateTime:
                if (isNull) { Byte(0); break; }
                var date = (DateTime)v;
                int days = (date.Date - Epoch).Days;
                long ticks = (long)Math.Round(date.TimeOfDay.TotalMilliseconds * 0.3);
                if (ticks >= 300L * 86400) { days++; ticks = 0; }
                Byte(8); Int32(days); Int32((int)ticks);
                break;
            case Kind.VarBinary:
                if (isNull) { UInt16(0xFFFF); break; }
                // The length here is always a two-byte count with no PLP chunking, whereas SQL
                // Server sends varbinary(max) values in the PLP chunked format.
                UInt16((ushort)((byte[])v).Length); Bytes((byte[])v);
                break;
            default:
                if (isNull) { UInt16(0xFFFF); break; }
                byte[] text = Encoding.Unicode.GetBytes((string)v);
                UInt16((ushort)text.Length); Bytes(text);
                break;
        }
    }
}

/// <summary>Reads an RPC request: names, lengths and typed parameter values.</summary>
public sealed class TdsReader
{
    readonly byte[] mData;
    int mPosition;

    public TdsReader(byte[] data, int position) { mData = data; mPosition = position; }

    public bool AtEnd => mPosition >= mData.Length;
    public byte Byte() => mData[mPosition++];
    public ushort UInt16() { ushort v = BitConverter.ToUInt16(mData, mPosition); mPosition += 2; return v; }
    public int Int32() { int v = BitConverter.ToInt32(mData, mPosition); mPosition += 4; return v; }
    byte[] Take(int n) { byte[] b = mData[mPosition..(mPosition + n)]; mPosition += n; return b; }
    public string Chars(int n) => Encoding.Unicode.GetString(Take(n * 2));

    public object Value()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x1F: return null;
            case 0x30: return (int)Byte();
            case 0x32: return Byte() != 0;
            case 0x34: return (int)BitConverter.ToInt16(Take(2));
            case 0x38: return Int32();
            case 0x7F: return BitConverter.ToInt64(Take(8));
            case 0x3B: return (double)BitConverter.ToSingle(Take(4));
            case 0x3E: return BitConverter.ToDouble(Take(8));
            case 0x3C: return Money(8);
            case 0x3D: return DateTime(8);
            case 0x26: Byte(); return Byte() switch { 0 => null, 1 => (int)Byte(), 2 => (int)BitConverter.ToInt16(Take(2)), 4 => Int32(), _ => BitConverter.ToInt64(Take(8)) };
            case 0x68: Byte(); return Byte() == 0 ? null : Byte() != 0;
            case 0x6D: Byte(); return Byte() switch { 0 => null, 4 => (double)BitConverter.ToSingle(Take(4)), _ => BitConverter.ToDouble(Take(8)) };
            case 0x6E: Byte(); { byte n = Byte(); return n == 0 ? null : Money(n); }
            case 0x6F: Byte(); { byte n = Byte(); return n == 0 ? null : DateTime(n); }
            case 0x24: Byte(); { byte n = Byte(); return n == 0 ? null : new Guid(Take(16)); }
            case 0x6A: case 0x6C:
                {
                    Byte(); Byte(); byte scale = Byte();
                    byte n = Byte();
                    if (n == 0) return null;
                    bool positive = Byte() == 1;
                    decimal value = (decimal)new BigInteger(Take(n - 1), isUnsigned: true) / (decimal)Math.Pow(10, scale);
                    return positive ? value : -value;
                }
            case 0x28: { byte n = Byte(); return n == 0 ? null : new DateTime(1, 1, 1).AddDays(Days3()); }
            case 0x2A:
                {
                    byte scale = Byte(), n = Byte();
                    if (n == 0) return null;
                    byte[] time = Take(n - 3);
                    ulong units = 0;
                    for (int i = time.Length - 1; i >= 0; i--) units = units * 256 + time[i];
                    return new DateTime(1, 1, 1).AddDays(Days3()).AddTicks((long)(units * Math.Pow(10, 7 - scale)));
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                {
                    ushort max = UInt16(); Take(5);
                    byte[] bytes = max == 0xFFFF ? Plp() : Short();
                    // The five collation bytes skipped above are ignored, so 0xA7 and 0xAF text is
                    // always decoded as Latin-1, whereas SQL Server decodes it with the code page
                    // of the parameter's collation.
                    return bytes == null ? null : type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes);
                }
            case 0xA5: case 0xAD: { ushort max = UInt16(); return max == 0xFFFF ? Plp() : Short(); }
            case 0x63: case 0x23:
                {
                    Int32(); Take(5);
                    int n = Int32();
                    if (n == -1) return null;
                    byte[] bytes = Take(n);
                    return type == 0x63 ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes);
                }
            case 0x22: { Int32(); int n = Int32(); return n == -1 ? null : Take(n); }
            // Types not listed above, such as time (0x29) and datetimeoffset (0x2B), are refused
            // with an error in this stub, whereas SQL Server accepts them as RPC parameters.
            default: throw new SqlError(8016, $"The stand-in does not take parameters of TDS type 0x{type:X2}.");
        }
    }

    byte[] Short() { ushort n = UInt16(); return n == 0xFFFF ? null : Take(n); }

    byte[] Plp()
    {
        ulong total = BitConverter.ToUInt64(Take(8));
        if (total == ulong.MaxValue) return null;
        var bytes = new MemoryStream();
        for (int n = Int32(); n != 0; n = Int32()) bytes.Write(Take(n));
        return bytes.ToArray();
    }

    int Days3() { byte[] b = Take(3); return b[0] | b[1] << 8 | b[2] << 16; }

    decimal Money(int n) => n == 4 ? Int32() / 10000m : (((long)Int32() << 32) | (uint)Int32()) / 10000m;

    object DateTime(int n) => n == 4
        ? Tokens.Epoch.AddDays(UInt16()).AddMinutes(UInt16())
        : Tokens.Epoch.AddDays(Int32()).AddMilliseconds((uint)Int32() / 0.3);
}
