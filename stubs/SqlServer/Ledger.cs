// SQL Server stand-in (stubs/): the SQLite side. One SQLite file per database name; every
// statement is translated from T-SQL and run by SQLite, and each result column is given the SQL
// Server type that its declared column (or the aggregate over it) has.
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class SqlError : Exception
{
    public SqlError(int number, string message) : base(message) { Number = number; }
    public int Number { get; }
}

public enum Kind { Int, SmallInt, BigInt, Bit, Money, Decimal, Float, DateTime, NVarChar, VarBinary }

public sealed record SqlType(Kind Kind, int Size = 0, byte Precision = 18, byte Scale = 0)
{
    static readonly Regex Declared = new(@"^\s*(\w+)\s*(?:\(\s*(\d+|max)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase);

    /// <summary>The SQL Server type of a declared column type, or null when it names none.</summary>
    public static SqlType Parse(string declared)
    {
        Match m = Declared.Match(declared ?? "");
        if (!m.Success) return null;
        string name = m.Groups[1].Value.ToLowerInvariant();
        int.TryParse(m.Groups[2].Value, out int size);
        switch (name)
        {
            case "int": case "integer": return new SqlType(Kind.Int);
            case "smallint": return new SqlType(Kind.SmallInt);
            case "bigint": return new SqlType(Kind.BigInt);
            case "bit": return new SqlType(Kind.Bit);
            case "money": case "smallmoney": return new SqlType(Kind.Money, 0, 19, 4);
            case "decimal": case "numeric":
                return new SqlType(Kind.Decimal, 0, (byte)(size == 0 ? 18 : size), byte.Parse(m.Groups[3].Success ? m.Groups[3].Value : "0"));
            // Here real maps to an 8-byte double. SQL Server's real is 4-byte, and SqlClient
            // returns it as Single.
            case "float": case "real": case "double": return new SqlType(Kind.Float);
            case "datetime": case "smalldatetime": case "date": case "datetime2": return new SqlType(Kind.DateTime);
            // In this stub uniqueidentifier is read back as a string, while SqlClient returns a
            // Guid.
            case "char": case "nchar": case "varchar": case "nvarchar": case "text": case "ntext": case "uniqueidentifier":
                return new SqlType(Kind.NVarChar, size == 0 || size > 4000 ? 4000 : size);
            case "binary": case "varbinary": case "image": case "blob": return new SqlType(Kind.VarBinary, 8000);
            default: return null;
        }
    }

    /// <summary>The type SQL Server would give a value of this .NET type.</summary>
    public static SqlType FromValue(object value) => value switch
    {
        long l when l >= int.MinValue && l <= int.MaxValue => new SqlType(Kind.Int),
        long => new SqlType(Kind.BigInt),
        double => new SqlType(Kind.Float),
        string => new SqlType(Kind.NVarChar, 4000),
        byte[] => new SqlType(Kind.VarBinary, 8000),
        _ => new SqlType(Kind.Int),
    };

    /// <summary>Converts what SQLite stored to the .NET value of this type (DBNull for null).</summary>
    public object ToClr(object raw)
    {
        if (raw == null || raw is DBNull) return DBNull.Value;
        var inv = CultureInfo.InvariantCulture;
        switch (Kind)
        {
            case Kind.Int: return Convert.ToInt32(Convert.ToDecimal(raw, inv));
            case Kind.SmallInt: return Convert.ToInt16(Convert.ToDecimal(raw, inv));
            case Kind.BigInt: return Convert.ToInt64(Convert.ToDecimal(raw, inv));
            case Kind.Bit: return raw is string s ? s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) || s == "-1" : Convert.ToDouble(raw, inv) != 0;
            case Kind.Money: case Kind.Decimal: return Math.Round(Convert.ToDecimal(raw, inv), Scale, MidpointRounding.AwayFromZero);
            case Kind.Float: return Convert.ToDouble(raw, inv);
            case Kind.DateTime: return raw is string d ? DateTime.Parse(d, inv) : DateTime.FromOADate(Convert.ToDouble(raw, inv));
            case Kind.VarBinary: return raw as byte[] ?? System.Text.Encoding.UTF8.GetBytes(Convert.ToString(raw, inv));
            default: return raw is byte[] b ? System.Text.Encoding.UTF8.GetString(b) : Convert.ToString(raw, inv);
        }
    }
}

public sealed class Column
{
    public string Name;
    public SqlType Type;
    public string BaseTable;
    public string BaseColumn;
    public bool IsKey;
    public bool IsIdentity;
    public bool Nullable = true;
}

public sealed class Databases
{
    readonly string mFolder;
    public Databases(string folder) { mFolder = folder; }

    static bool IsMaster(string name) => name.Equals("master", StringComparison.OrdinalIgnoreCase);

    string PathOf(string name)
    {
        if (!Regex.IsMatch(name, @"^[\w\-]+$")) throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
        return Path.Combine(mFolder, name + ".db");
    }

    public bool Exists(string name) => IsMaster(name) || File.Exists(PathOf(name));

    public void Create(string name)
    {
        if (Exists(name)) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        using var connection = new SqliteConnection($"Data Source={PathOf(name)}");
        connection.Open();
    }

    public void Drop(string name)
    {
        if (IsMaster(name) || !Exists(name)) throw new SqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
        File.Delete(PathOf(name));
    }

    public Ledger Open(string name)
    {
        if (!Exists(name)) throw new SqlError(4060, $"Cannot open database \"{name}\" requested by the login. The login failed.");
        // In this stub master opens as a fresh in-memory SQLite database each time, so nothing
        // created in it outlives the connection, unlike SQL Server's master.
        return new Ledger(name, IsMaster(name) ? ":memory:" : PathOf(name));
    }
}

public sealed class Ledger : IDisposable
{
    readonly SqliteConnection mConnection;
    readonly Dictionary<string, Dictionary<string, Column>> mTables = new(StringComparer.OrdinalIgnoreCase);

    public Ledger(string name, string file)
    {
        Name = name;
        mConnection = new SqliteConnection($"Data Source={file};Pooling=False;Default Timeout=30");
        mConnection.Open();
        // SQL Server compares datetime values as dates, whatever text SQLite holds for them.
        mConnection.CreateCollation("TSQLDATE", (a, b) =>
            DateTime.TryParse(a, CultureInfo.InvariantCulture, DateTimeStyles.None, out var x) &&
            DateTime.TryParse(b, CultureInfo.InvariantCulture, DateTimeStyles.None, out var y)
                ? x.CompareTo(y) : string.Compare(a, b, StringComparison.OrdinalIgnoreCase));
    }

    public string Name { get; }

    public void Dispose() => mConnection.Dispose();

    /// <summary>Runs one T-SQL statement with its parameters (name to .NET value).</summary>
    public SqliteDataReader Execute(string tsql, IDictionary<string, object> parameters)
    {
        string sql = Translator.Translate(tsql);
        if (Regex.IsMatch(sql, @"^\s*(CREATE|ALTER|DROP)\b", RegexOptions.IgnoreCase)) mTables.Clear();
        var command = mConnection.CreateCommand();
        command.CommandText = sql;
        foreach (var p in parameters ?? new Dictionary<string, object>())
        {
            object value = p.Value switch
            {
                null => DBNull.Value,
                bool b => b ? 1L : 0L,
                decimal d => (double)d,
                DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
                Guid g => g.ToString(),
                _ => p.Value,
            };
            command.Parameters.AddWithValue(p.Key, value);
        }
        try
        {
            return command.ExecuteReader();
        }
        catch (SqliteException e)
        {
            // SQLite code 19 covers every constraint failure, including NOT NULL, foreign key and
            // CHECK, and all of them become 2627 here. Every other error becomes 102. SQL Server
            // gives distinct numbers, such as 515 for NULL into a NOT NULL column, 547 for foreign
            // key or check conflicts and 208 for an unknown object.
            throw new SqlError(e.SqliteErrorCode == 19 ? 2627 : 102, e.Message);
        }
    }

    /// <summary>The SQL Server columns of a result: declared types for table columns, the
    /// argument's type for aggregates, and the first value's type otherwise.</summary>
    public List<Column> Describe(SqliteDataReader reader, string tsql, object[] firstRow)
    {
        DataTable schema = reader.GetSchemaTable();
        List<string> items = Translator.SelectItems(Translator.Translate(tsql));
        var result = new List<Column>();
        for (int i = 0; i < reader.FieldCount; i++)
        {
            string table = schema.Rows[i]["BaseTableName"] as string;
            string name = schema.Rows[i]["BaseColumnName"] as string;
            Column declared = string.IsNullOrEmpty(table) ? null : Lookup(table, name);
            var column = new Column { Name = reader.GetName(i) };
            if (declared != null)
            {
                column.Type = declared.Type;
                column.BaseTable = declared.BaseTable;
                column.BaseColumn = declared.BaseColumn;
                column.IsKey = declared.IsKey;
                column.IsIdentity = declared.IsIdentity;
                column.Nullable = declared.Nullable;
            }
            else
            {
                column.Type = (items.Count == reader.FieldCount ? Infer(items[i]) : null)
                    ?? SqlType.FromValue(firstRow?[i]);
            }
            result.Add(column);
        }
        return result;
    }

    Column Lookup(string table, string column)
    {
        if (!mTables.TryGetValue(table, out var columns))
        {
            columns = new Dictionary<string, Column>(StringComparer.OrdinalIgnoreCase);
            using var command = mConnection.CreateCommand();
            command.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = $t";
            command.Parameters.AddWithValue("$t", table);
            string createSql = command.ExecuteScalar() as string ?? "";
            command.CommandText = "SELECT name, type, \"notnull\", pk FROM pragma_table_info($t)";
            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                string name = reader.GetString(0);
                columns[name] = new Column
                {
                    Name = name,
                    Type = SqlType.Parse(reader.GetString(1)) ?? new SqlType(Kind.NVarChar, 4000),
                    BaseTable = table,
                    BaseColumn = name,
                    Nullable = reader.GetInt64(2) == 0,
                    IsKey = reader.GetInt64(3) > 0,
                    IsIdentity = Regex.IsMatch(createSql, $@"\[?{Regex.Escape(name)}\]?\s+INTEGER\s+PRIMARY\s+KEY\s+AUTOINCREMENT", RegexOptions.IgnoreCase),
                };
            }
            mTables[table] = columns;
        }
        return columns.TryGetValue(column ?? "", out var found) ? found : null;
    }

    IEnumerable<string> TableNames()
    {
        using var command = mConnection.CreateCommand();
        command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name";
        using var reader = command.ExecuteReader();
        var names = new List<string>();
        while (reader.Read()) names.Add(reader.GetString(0));
        return names;
    }

    static readonly Regex Call = new(@"^(\w+)\s*\((.*)\)$", RegexOptions.Singleline);
    static readonly Regex ColumnRef = new(@"^(?:\[?(\w+)\]?\.)?\[?(\w+)\]?$");

    /// <summary>The type SQL Server gives a select-list expression, where it can be told.</summary>
    SqlType Infer(string expression)
    {
        string e = Translator.StripAlias(expression).Trim();
        while (e.StartsWith('(') && e.EndsWith(')') && Balanced(e[1..^1])) e = e[1..^1].Trim();
        Match call = Call.Match(e);
        if (call.Success)
        {
            string argument = Translator.TopLevel(call.Groups[2].Value, ',')[0];
            argument = Regex.Replace(argument, @"^\s*DISTINCT\s+", "", RegexOptions.IgnoreCase);
            switch (call.Groups[1].Value.ToUpperInvariant())
            {
                case "COUNT": case "LENGTH": return new SqlType(Kind.Int);
                case "SUM": case "MAX": case "MIN": case "AVG": case "ABS": case "ROUND": case "IFNULL": case "COALESCE":
                    SqlType inner = Infer(argument);
                    return inner != null && inner.Kind == Kind.SmallInt && call.Groups[1].Value.ToUpperInvariant() == "SUM" ? new SqlType(Kind.Int) : inner;
                default: return null;
            }
        }
        if (Regex.IsMatch(e, @"^-?\d+$")) return new SqlType(Kind.Int);
        if (Regex.IsMatch(e, @"^-?\d*\.\d+$")) return new SqlType(Kind.Decimal, 0, 18, (byte)(e.Length - e.IndexOf('.') - 1));
        if (e.StartsWith('\'')) return new SqlType(Kind.NVarChar, 4000);
        Match reference = ColumnRef.Match(e);
        if (!reference.Success) return null;
        if (reference.Groups[1].Success && Lookup(reference.Groups[1].Value, reference.Groups[2].Value) is Column c) return c.Type;
        return TableNames().Select(t => Lookup(t, reference.Groups[2].Value)).FirstOrDefault(x => x != null)?.Type;
    }

    static bool Balanced(string s)
    {
        int depth = 0;
        foreach (char ch in s)
        {
            if (ch == '(') depth++;
            if (ch == ')' && --depth < 0) return false;
        }
        return depth == 0;
    }
}
