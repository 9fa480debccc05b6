// SQL Server stand-in (stubs/): the T-SQL that the services send and SQLite lacks, rewritten
// into SQLite's dialect (TOP, ISNULL, GETDATE, LEN, N'', dbo., IDENTITY, and SQL Server's
// case-insensitive text comparison through the columns' collation).
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

public static class Translator
{
    const RegexOptions I = RegexOptions.IgnoreCase;

    /// <summary>Splits a batch into statements at top-level semicolons, dropping comments.</summary>
    public static List<string> Split(string batch)
    {
        var statements = new List<string>();
        var current = new StringBuilder();
        for (int i = 0; i < batch.Length; i++)
        {
            char c = batch[i];
            if (c == '-' && i + 1 < batch.Length && batch[i + 1] == '-')
            {
                while (i < batch.Length && batch[i] != '\n') i++;
                current.Append('\n');
            }
            else if (c == '/' && i + 1 < batch.Length && batch[i + 1] == '*')
            {
                int end = batch.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? batch.Length : end + 1;
                current.Append(' ');
            }
            else if (c == '\'' || c == '[' || c == '"')
            {
                int end = Skip(batch, i);
                current.Append(batch, i, end - i);
                i = end - 1;
            }
            else if (c == ';')
            {
                statements.Add(current.ToString());
                current.Clear();
            }
            else current.Append(c);
        }
        statements.Add(current.ToString());
        // SqlClient appends its reset options to the command text without a semicolon.
        return statements.SelectMany(s => Regex.Split(s, @"\s+(?=SET\s+(?:FMTONLY|NO_BROWSETABLE)\s+(?:ON|OFF)\s*$)", I))
            .Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
    }

    /// <summary>The index just past the quoted run (string, [name] or "name") starting at i.</summary>
    static int Skip(string s, int i)
    {
        char close = s[i] == '[' ? ']' : s[i];
        int j = i + 1;
        while (j < s.Length)
        {
            if (s[j] == close)
            {
                if (j + 1 < s.Length && s[j + 1] == close) { j += 2; continue; }
                return j + 1;
            }
            j++;
        }
        return j;
    }

    /// <summary>Splits at a separator outside parentheses and quotes.</summary>
    public static List<string> TopLevel(string s, char separator)
    {
        var parts = new List<string>();
        int depth = 0, start = 0;
        for (int i = 0; i < s.Length; i++)
        {
            char c = s[i];
            if (c == '\'' || c == '[' || c == '"') { i = Skip(s, i) - 1; continue; }
            if (c == '(') depth++;
            else if (c == ')') depth--;
            else if (c == separator && depth == 0) { parts.Add(s[start..i]); start = i + 1; }
        }
        parts.Add(s[start..]);
        return parts;
    }

    /// <summary>The select list of a SELECT statement, one item per column, or none.</summary>
    public static List<string> SelectItems(string sql)
    {
        Match select = Regex.Match(sql, @"^\s*SELECT\s+(DISTINCT\s+)?", I);
        if (!select.Success) return new List<string>();
        string rest = sql[select.Length..];
        int depth = 0;
        for (int i = 0; i < rest.Length; i++)
        {
            char c = rest[i];
            if (c == '\'' || c == '[' || c == '"') { i = Skip(rest, i) - 1; continue; }
            if (c == '(') depth++;
            else if (c == ')') depth--;
            else if (depth == 0 && Regex.IsMatch(rest[i..], @"^\bFROM\b", I) && (i == 0 || !char.IsLetterOrDigit(rest[i - 1])))
            {
                rest = rest[..i];
                break;
            }
        }
        return TopLevel(rest, ',').Select(s => s.Trim()).ToList();
    }

    public static string StripAlias(string item) => Regex.Replace(item, @"\s+AS\s+(\[[^\]]+\]|\w+)\s*$", "", I);

    /// <summary>Rewrites one T-SQL statement for SQLite.</summary>
    public static string Translate(string statement)
    {
        // String literals are set aside so that no rewrite touches their text.
        var literals = new List<string>();
        var text = new StringBuilder();
        for (int i = 0; i < statement.Length; i++)
        {
            char c = statement[i];
            if (c == '\'')
            {
                int end = Skip(statement, i);
                // N'...' is a Unicode literal in T-SQL; SQLite's are all Unicode.
                if (text.Length > 0 && (text[^1] == 'N' || text[^1] == 'n') && (text.Length == 1 || !char.IsLetterOrDigit(text[^2]) && text[^2] != '_'))
                    text.Length--;
                text.Append('\u0001').Append(literals.Count).Append('\u0002');
                literals.Add(statement[i..end]);
                i = end - 1;
            }
            else text.Append(c);
        }
        string sql = text.ToString();

        sql = Regex.Replace(sql, @"\[?\bdbo\]?\.", "", I);
        sql = Regex.Replace(sql, @"\bISNULL\s*\(", "IFNULL(", I);
        sql = Regex.Replace(sql, @"\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", I);
        sql = Regex.Replace(sql, @"\bLEN\s*\(", "LENGTH(", I);
        Match top = Regex.Match(sql, @"^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?\s+", I);
        if (top.Success) sql = "SELECT " + top.Groups[1].Value + sql[top.Length..] + " LIMIT " + top.Groups[2].Value;

        if (Regex.IsMatch(sql, @"^\s*CREATE\s+TABLE\b", I))
        {
            sql = Regex.Replace(sql, @"\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", I);
            sql = Regex.Replace(sql, @"(?<=[\w\]]\s+)(n?varchar|n?char|n?text)\b(\s*\(\s*(\d+|max)\s*\))?", "$0 COLLATE NOCASE", I);
            sql = Regex.Replace(sql, @"(?<=[\w\]]\s+)(datetime2?|smalldatetime|date)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE TSQLDATE", I);
            sql = Regex.Replace(sql, @"\b(NON)?CLUSTERED\b", "", I);
        }

        return Regex.Replace(sql, "\u0001(\\d+)\u0002", m => literals[int.Parse(m.Groups[1].Value)]);
    }
}
