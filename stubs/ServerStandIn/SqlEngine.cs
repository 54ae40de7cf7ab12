// Part of the SQL Server stand-in (see Program.cs): runs the T-SQL that the project sends on SQLite,
// one database file per catalog. Only the T-SQL the project uses is translated.
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

enum ColType { Int, BigInt, Bit, Float, Decimal, DateTime, NVarChar, VarBinary }

class Column
{
    public string Name, BaseTable, BaseColumn;
    public ColType Type;
    public int Scale;
    public bool IsKey;
}

class StatementResult
{
    public List<Column> Columns;          // null for a statement that returns no rows
    public List<object[]> Rows = new();
    public int RecordsAffected = -1;
    public bool IsSelect => Columns != null;
}

class SqlEngine : IDisposable
{
    public readonly SqliteConnection Db;
    public bool FmtOnly, Browse;

    static readonly Regex SetOption = new(@"(\bSET\s+(?:FMTONLY|NO_BROWSETABLE)\s+(?:ON|OFF)\s*;?)", RegexOptions.IgnoreCase);
    static readonly Regex Top = new(@"^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase);
    static readonly Regex DboPrefix = new(@"(?:(?:\[[^\]]+\]|\w+)\.)?\bdbo\.", RegexOptions.IgnoreCase);
    static readonly Regex Identity = new(@"@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", RegexOptions.IgnoreCase);
    static readonly Regex IdentityColumn = new(@"\b(?:BIG)?INT(?:EGER)?\s+IDENTITY\s*(?:\(\s*\d+\s*,\s*\d+\s*\))?\s+(?:NOT\s+NULL\s+)?PRIMARY\s+KEY", RegexOptions.IgnoreCase);

    public SqlEngine(string dataDir, string catalog)
    {
        Db = new SqliteConnection("Data Source=" + Path.Combine(dataDir, catalog + ".db"));
        Db.Open();
        using var cmd = Db.CreateCommand();
        cmd.CommandText = "PRAGMA journal_mode=WAL";
        cmd.ExecuteNonQuery();
    }

    public void Dispose() => Db.Dispose();

    public void Run(string sql) { using var c = Db.CreateCommand(); c.CommandText = sql; c.ExecuteNonQuery(); }

    /// <summary>Runs each statement of the batch in order, handing on each one's result.</summary>
    public void Execute(string batch, IDictionary<string, object> parameters, Action<StatementResult> onResult)
    {
        foreach (var part in SetOption.Split(batch))
        {
            var m = SetOption.Match(part);
            if (m.Success && m.Value == part)
            {
                bool on = part.TrimEnd(';', ' ').EndsWith("ON", StringComparison.OrdinalIgnoreCase);
                if (part.Contains("FMTONLY", StringComparison.OrdinalIgnoreCase)) FmtOnly = on; else Browse = on;
                continue;
            }
            foreach (var statement in SplitStatements(part))
            {
                // Any SET other than FMTONLY and NO_BROWSETABLE is dropped here. SET NOCOUNT ON,
                // for example, changes nothing, whereas SQL Server stops sending row counts.
                if (Regex.IsMatch(statement, @"^\s*SET\s", RegexOptions.IgnoreCase)) continue;
                var result = ExecuteStatement(Translate(statement), parameters);
                if (result != null) onResult(result);
            }
        }
    }

    static IEnumerable<string> SplitStatements(string sql)
    {
        int start = 0; char quote = '\0';
        for (int i = 0; i < sql.Length; i++)
        {
            char c = sql[i];
            if (quote != '\0') { if (c == quote) quote = '\0'; }
            else if (c == '\'' || c == '"') quote = c;
            else if (c == '[') quote = ']';
            else if (c == ';') { if (sql[start..i].Trim().Length > 0) yield return sql[start..i]; start = i + 1; }
        }
        if (sql[start..].Trim().Length > 0) yield return sql[start..];
    }

    static string Translate(string sql)
    {
        sql = DboPrefix.Replace(sql, "");
        // last_insert_rowid() reports the connection's last insert into any table, even one
        // without an identity column. SQL Server's @@IDENTITY and SCOPE_IDENTITY() change only
        // when an identity value is generated.
        sql = Identity.Replace(sql, "NULLIF(last_insert_rowid(), 0)");
        sql = IdentityColumn.Replace(sql, "INTEGER PRIMARY KEY AUTOINCREMENT");
        var top = Top.Match(sql);
        if (top.Success) sql = Top.Replace(sql, "$1") + " LIMIT " + top.Groups[2].Value;
        return sql;
    }

    StatementResult ExecuteStatement(string sql, IDictionary<string, object> parameters)
    {
        bool isSelect = Regex.IsMatch(sql, @"^\s*(SELECT|WITH)\b", RegexOptions.IgnoreCase);
        if (FmtOnly && !isSelect) return null;
        using var cmd = Db.CreateCommand();
        cmd.CommandText = sql;
        foreach (var p in parameters)
        {
            if (Regex.IsMatch(sql, Regex.Escape(p.Key) + @"\b", RegexOptions.IgnoreCase)) cmd.Parameters.AddWithValue(p.Key, ToSqlite(p.Value));
        }
        using var reader = cmd.ExecuteReader();
        if (reader.FieldCount == 0)
        {
            bool changes = Regex.IsMatch(sql, @"^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase);
            return new StatementResult { RecordsAffected = changes ? reader.RecordsAffected : -1 };
        }
        var result = new StatementResult { Columns = ReadColumns(reader) };
        while (!FmtOnly && reader.Read())
        {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            result.Rows.Add(row);
        }
        for (int i = 0; i < result.Columns.Count; i++) InferType(result.Columns[i], result.Rows, i);
        return result;
    }

    /// <summary>
    /// Decimals are stored as double, so DECIMAL values keep only double precision, unlike SQL
    /// Server's exact decimal. Dates are stored as text to the millisecond.
    /// </summary>
    static object ToSqlite(object value) => value switch
    {
        decimal d => (double)d,
        bool b => b ? 1L : 0L,
        DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
        null => DBNull.Value,
        _ => value
    };

    List<Column> ReadColumns(SqliteDataReader reader)
    {
        var schema = reader.GetSchemaTable();
        var columns = new List<Column>();
        var tables = new Dictionary<string, List<(string Name, string Type, bool Pk)>>();
        foreach (DataRow r in schema.Rows)
        {
            var col = new Column
            {
                Name = r["ColumnName"].ToString(),
                BaseTable = r["BaseTableName"] as string,
                BaseColumn = r["BaseColumnName"] as string,
            };
            if (string.IsNullOrEmpty(col.BaseTable)) col.BaseTable = null;
            string declared = reader.GetDataTypeName(columns.Count);
            if (col.BaseTable != null)
            {
                // The table's own declaration keeps a type's size and scale, as in DECIMAL(10,2).
                if (!tables.TryGetValue(col.BaseTable, out var info)) tables[col.BaseTable] = info = TableInfo(col.BaseTable);
                declared = info.FirstOrDefault(c => c.Name.Equals(col.BaseColumn, StringComparison.OrdinalIgnoreCase)).Type ?? declared;
            }
            FromDeclaredType(col, declared);
            columns.Add(col);
        }
        // A table's key columns count as keys only when the result holds all of them.
        foreach (var (table, info) in tables)
        {
            var pk = info.Where(c => c.Pk).Select(c => c.Name.ToUpperInvariant()).ToList();
            var keys = columns.Where(c => c.BaseTable == table && pk.Contains(c.BaseColumn.ToUpperInvariant())).ToList();
            if (pk.Count > 0 && keys.Select(k => k.BaseColumn.ToUpperInvariant()).Distinct().Count() == pk.Count)
                keys.ForEach(k => k.IsKey = true);
        }
        return columns;
    }

    List<(string Name, string Type, bool Pk)> TableInfo(string table)
    {
        var info = new List<(string, string, bool)>();
        using var cmd = Db.CreateCommand();
        cmd.CommandText = "SELECT name, type, pk FROM pragma_table_info(@t)";
        cmd.Parameters.AddWithValue("@t", table);
        using var r = cmd.ExecuteReader();
        while (r.Read()) info.Add((r.GetString(0), r.GetString(1), r.GetInt64(2) > 0));
        return info;
    }

    static void FromDeclaredType(Column col, string declared)
    {
        var d = (declared ?? "").ToUpperInvariant();
        col.Type = (ColType)(-1);
        if (d.Contains("BIGINT")) col.Type = ColType.BigInt;
        else if (d.Contains("INT")) col.Type = ColType.Int;
        else if (d.Contains("BIT") || d.Contains("BOOL")) col.Type = ColType.Bit;
        else if (d.Contains("DEC") || d.Contains("NUMERIC") || d.Contains("MONEY"))
        {
            col.Type = ColType.Decimal;
            var m = Regex.Match(d, @"\(\s*\d+\s*,\s*(\d+)\s*\)");
            col.Scale = m.Success ? int.Parse(m.Groups[1].Value) : d.Contains("MONEY") ? 4 : 0;
        }
        else if (d.Contains("FLOAT") || d.Contains("REAL") || d.Contains("DOUB")) col.Type = ColType.Float;
        else if (d.Contains("DATE") || d.Contains("TIME")) col.Type = ColType.DateTime;
        else if (d.Contains("CHAR") || d.Contains("TEXT") || d.Contains("CLOB")) col.Type = ColType.NVarChar;
        else if (d.Contains("BLOB") || d.Contains("BINARY") || d.Contains("IMAGE")) col.Type = ColType.VarBinary;
    }

    /// <summary>An expression has no declared type: it takes the type of its values.</summary>
    static void InferType(Column col, List<object[]> rows, int i)
    {
        var values = rows.Select(r => r[i]).Where(v => v != DBNull.Value).ToList();
        bool allIntegers = values.Count > 0 && values.All(v => v is long);
        if (col.Type == (ColType)(-1))
        {
            if (allIntegers) col.Type = ColType.Int;
            else if (values.Count > 0 && values.All(v => v is long || v is double)) col.Type = ColType.Float;
            else if (values.Count > 0 && values.All(v => v is byte[])) col.Type = ColType.VarBinary;
            else col.Type = ColType.NVarChar;
        }
        if (col.Type == ColType.Int && values.Any(v => v is long l && (l > int.MaxValue || l < int.MinValue)))
            col.Type = ColType.BigInt;
    }
}
