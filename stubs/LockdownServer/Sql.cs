// Stand-in for the site's SQL Server: runs the program's T-SQL statements on SQLite, bridging
// where SQLite would read them otherwise, and the server commands (SET, BACKUP, DROP DATABASE,
// sp_attach_db, sp_detach_db) on the catalog files.
using System.Data;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace LockdownServer;

public enum ColumnType { Int, BigInt, Bit, Float, DateTime, NVarChar }

public class Column
{
    public string Name;
    public ColumnType Type;
    public bool IsKey, IsIdentity;
    public int Table;            // 1-based index into Result.Tables; 0 for an expression
    public string BaseName;
}

/// <summary>One statement's outcome: a result set (Columns set) or a row count.</summary>
public class Result
{
    public List<Column> Columns;
    public List<object[]> Rows = new List<object[]>();
    public List<string> Tables = new List<string>();
    public bool Browse;
    public long Count;
    public bool HasCount;
}

public static class Sql
{
    public static IEnumerable<Result> Run(Session session, string batch, Dictionary<string, object> parameters)
    {
        foreach (string statement in Split(batch))
        {
            Result r = RunOne(session, statement.Trim(), parameters);
            if (r != null) yield return r;
        }
    }

    /// <summary>Statements split at semicolons outside literals and brackets, and before the
    /// option settings that SqlClient appends to a command without one.</summary>
    private static IEnumerable<string> Split(string batch)
    {
        batch = Regex.Replace(batch, @"\s+(?=SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\b)", ";", RegexOptions.IgnoreCase);
        StringBuilder current = new StringBuilder();
        char quote = '\0';
        foreach (char c in batch)
        {
            if (quote != '\0') { if (c == quote) quote = '\0'; }
            else if (c == '\'' || c == '"') quote = c;
            else if (c == '[') quote = ']';
            else if (c == ';') { if (current.ToString().Trim().Length > 0) yield return current.ToString(); current.Clear(); continue; }
            current.Append(c);
        }
        if (current.ToString().Trim().Length > 0) yield return current.ToString();
    }

    private static string Unquote(string name) => name.Trim().TrimStart('[').TrimEnd(']').Replace("]]", "]");

    private static Dictionary<string, string> ExecArguments(string statement)
    {
        Dictionary<string, string> args = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (Match m in Regex.Matches(statement, @"@(\w+)\s*=\s*(?:N?'((?:[^']|'')*)'|(\w+))"))
            args[m.Groups[1].Value] = m.Groups[2].Success ? m.Groups[2].Value.Replace("''", "'") : m.Groups[3].Value;
        return args;
    }

    private static Result RunOne(Session session, string statement, Dictionary<string, object> parameters)
    {
        Match m;
        if ((m = Regex.Match(statement, @"^SET\s+(\w+)\s+(ON|OFF)$", RegexOptions.IgnoreCase)).Success)
        {
            bool on = m.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
            if (m.Groups[1].Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) session.FmtOnly = on;
            if (m.Groups[1].Value.Equals("NO_BROWSETABLE", StringComparison.OrdinalIgnoreCase)) session.Browse = on;
            return new Result();
        }
        // SET options other than FMTONLY and NO_BROWSETABLE are accepted and change nothing, while
        // SQL Server applies them to the session.
        if (Regex.IsMatch(statement, @"^SET\s", RegexOptions.IgnoreCase)) return new Result();
        if ((m = Regex.Match(statement, @"^BACKUP\s+DATABASE\s+(\[(?:[^\]]|\]\])*\]|\w+)\s+TO\s+DISK\s*=\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase)).Success)
        {
            Catalogs.Backup(Unquote(m.Groups[1].Value), m.Groups[2].Value.Replace("''", "'"));
            return new Result();
        }
        if ((m = Regex.Match(statement, @"^DROP\s+DATABASE\s+(\[(?:[^\]]|\]\])*\]|\w+)$", RegexOptions.IgnoreCase)).Success)
        {
            Catalogs.Drop(Unquote(m.Groups[1].Value), session.Catalog);
            return new Result();
        }
        if ((m = Regex.Match(statement, @"^EXEC(?:UTE)?\s+(?:\w+\.\.)?(sp_attach_db|sp_detach_db)\b", RegexOptions.IgnoreCase)).Success)
        {
            Dictionary<string, string> args = ExecArguments(statement);
            if (m.Groups[1].Value.Equals("sp_attach_db", StringComparison.OrdinalIgnoreCase))
                Catalogs.Attach(args["dbname"], args["filename1"]);
            else
                Catalogs.Detach(args["dbname"]);
            return new Result();
        }
        // Under FMTONLY a SELECT still executes on SQLite and only its rows are left unread, and
        // any other statement returns no result at all. SQL Server runs nothing and sends metadata
        // only.
        if (session.FmtOnly && !Regex.IsMatch(statement, @"^SELECT\b", RegexOptions.IgnoreCase)) return null;
        return Query(session, Bridge(statement), parameters);
    }

    /// <summary>
    /// T-SQL that SQLite reads otherwise, outside literals: N'text' is a plain literal, and a number
    /// run into a keyword ("12AND") is two tokens.
    /// </summary>
    public static string Bridge(string sql)
    {
        StringBuilder output = new StringBuilder();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            if (c == '\'')
            {
                int end = i + 1;
                while (end < sql.Length && !(sql[end] == '\'' && (end + 1 >= sql.Length || sql[end + 1] != '\''))) end += sql[end] == '\'' ? 2 : 1;
                output.Append(sql, i, Math.Min(end + 1, sql.Length) - i);
                i = end + 1;
                continue;
            }
            bool tokenStart = i == 0 || !(char.IsLetterOrDigit(sql[i - 1]) || sql[i - 1] == '_' || sql[i - 1] == '@' || sql[i - 1] == '.');
            if ((c == 'N' || c == 'n') && tokenStart && i + 1 < sql.Length && sql[i + 1] == '\'') { i++; continue; }
            if (char.IsDigit(c) && tokenStart)
            {
                int end = i;
                while (end < sql.Length && (char.IsDigit(sql[end]) || sql[end] == '.')) end++;
                output.Append(sql, i, end - i);
                if (end < sql.Length && (char.IsLetter(sql[end]) || sql[end] == '_')) output.Append(' ');
                i = end;
                continue;
            }
            output.Append(c);
            i++;
        }
        return output.ToString();
    }

    private static object ToSqlite(object value) => value switch
    {
        null => DBNull.Value,
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
        bool b => b ? 1 : 0,
        decimal m => (double)m,
        _ => value,
    };

    private static Result Query(Session session, string sql, Dictionary<string, object> parameters)
    {
        using SqliteCommand cmd = session.Db.CreateCommand();
        cmd.CommandText = sql;
        cmd.Transaction = session.Transaction;
        if (parameters != null)
            foreach (KeyValuePair<string, object> p in parameters)
                if (sql.Contains(p.Key, StringComparison.OrdinalIgnoreCase)) cmd.Parameters.AddWithValue(p.Key, ToSqlite(p.Value));
        try
        {
            using SqliteDataReader reader = cmd.ExecuteReader();
            Result result = new Result();
            if (reader.FieldCount == 0)
            {
                result.Count = reader.RecordsAffected;
                result.HasCount = reader.RecordsAffected >= 0;
                return result;
            }
            while (!session.FmtOnly && reader.Read())
            {
                object[] row = new object[reader.FieldCount];
                reader.GetValues(row);
                result.Rows.Add(row);
            }
            result.Columns = Describe(reader, result, session.Browse);
            result.HasCount = true;
            result.Count = result.Rows.Count;
            return result;
        }
        catch (SqliteException ex)
        {
            throw Translate(ex);
        }
    }

    private static SqlError Translate(SqliteException ex)
    {
        string message = Regex.Replace(ex.Message, @"^SQLite Error \d+: '(.*)'\.?$", "$1", RegexOptions.Singleline);
        Match m;
        if ((m = Regex.Match(message, @"no such table: (\S+)")).Success) return new SqlError(208, "Invalid object name '" + m.Groups[1].Value + "'.");
        if ((m = Regex.Match(message, @"no such column: (\S+)")).Success) return new SqlError(207, "Invalid column name '" + m.Groups[1].Value + "'.");
        if (message.Contains("UNIQUE constraint")) return new SqlError(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key. " + message);
        if (message.Contains("ambiguous column name")) return new SqlError(209, "Ambiguous column name. " + message);
        // Any SQLite error not matched above becomes number 102, so error numbers often differ
        // from what SQL Server would raise for the same failure.
        return new SqlError(102, "Incorrect syntax: " + message);
    }

    /// <summary>Column types from their declared types (an expression's from its values), with the
    /// base table and key of each column when the client browses.</summary>
    private static List<Column> Describe(SqliteDataReader reader, Result result, bool browse)
    {
        List<Column> columns = new List<Column>();
        DataTable schema = browse ? reader.GetSchemaTable() : null;
        for (int i = 0; i < reader.FieldCount; i++)
        {
            string decl;
            try { decl = reader.GetDataTypeName(i).ToLowerInvariant(); } catch (InvalidOperationException) { decl = ""; }
            decl = decl.Split('(')[0].Trim();
            object sample = result.Rows.Select(r => r[i]).FirstOrDefault(v => v != DBNull.Value);
            ColumnType type = decl switch
            {
                "int" or "integer" or "smallint" or "tinyint" => ColumnType.Int,
                "bigint" => ColumnType.BigInt,
                "bit" => ColumnType.Bit,
                "float" or "real" or "money" or "decimal" or "numeric" => ColumnType.Float,
                "datetime" or "date" => ColumnType.DateTime,
                "" or "null" or "blob" => sample switch { long => ColumnType.Int, double => ColumnType.Float, null => ColumnType.Int, _ => ColumnType.NVarChar },
                _ => ColumnType.NVarChar,
            };
            if (type == ColumnType.Int && result.Rows.Any(r => r[i] is long l && (l > int.MaxValue || l < int.MinValue))) type = ColumnType.BigInt;
            Column column = new Column { Name = reader.GetName(i), Type = type };
            if (schema != null)
            {
                DataRow info = schema.Rows[i];
                string table = info["BaseTableName"] as string;
                if (!string.IsNullOrEmpty(table))
                {
                    if (!result.Tables.Contains(table)) result.Tables.Add(table);
                    column.Table = result.Tables.IndexOf(table) + 1;
                    column.BaseName = info["BaseColumnName"] as string;
                    column.IsKey = info["IsKey"] is true;
                    column.IsIdentity = info["IsAutoIncrement"] is true;
                }
                result.Browse = true;
            }
            columns.Add(column);
        }
        return columns;
    }
}
