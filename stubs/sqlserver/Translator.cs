// Stand-in for Microsoft SQL Server, for the tests and the example only; it is not a real server.
// Translates T-SQL batches (ScriptDom tokens) to PostgreSQL and runs them on one Npgsql connection.
using System.Globalization;
using System.Numerics;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn;

sealed class Variable
{
    public string PgType;   // null: untyped (RPC parameter)
    public object Value;    // null or DBNull: SQL NULL
}

sealed class ResultSet
{
    public List<string> Names = new();
    public List<Type> Types = new();
    public List<int> Scales = new();
    public List<object[]> Rows = new();
}

sealed class StatementResult
{
    public ResultSet Set;   // null when the statement returns no columns
    public long Count;
    public bool HasCount;
}

sealed class SqlError : Exception
{
    public SqlError(string message) : base(message) { }
}

/// SQL Server reads an empty text as 1900-01-01 where it is written into or compared with a DATETIME
/// column, as a literal or as a text parameter: such a token becomes '1900-01-01' before it is emitted.
sealed class EmptyDates(NpgsqlConnection pg, Dictionary<string, Variable> vars) : TSqlFragmentVisitor
{
    HashSet<string> dateColumns;

    void Pair(ScalarExpression column, ScalarExpression value)
    {
        if (column is not ColumnReferenceExpression { MultiPartIdentifier: { } id } || value.FirstTokenIndex != value.LastTokenIndex) return;
        if (!(value is StringLiteral { Value: "" } || value is VariableReference r && vars.TryGetValue(r.Name, out var v) && v.Value is "")) return;
        if (dateColumns == null)
        {
            dateColumns = new(StringComparer.OrdinalIgnoreCase);
            // Date columns are known by name alone across every table of the schema, so an empty
            // text set into or compared with a same-named non-date column of another table also
            // becomes a date, unlike SQL Server, which goes by the type of the column itself.
            using var cmd = new NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema = current_schema() AND data_type LIKE 'timestamp%'", pg);
            using var reader = cmd.ExecuteReader();
            while (reader.Read()) dateColumns.Add(reader.GetString(0));
        }
        if (!dateColumns.Contains(id.Identifiers[^1].Value)) return;
        var token = value.ScriptTokenStream[value.FirstTokenIndex];
        token.TokenType = TSqlTokenType.AsciiStringLiteral;
        token.Text = "'1900-01-01'";
    }

    public override void Visit(BooleanComparisonExpression e) { Pair(e.FirstExpression, e.SecondExpression); Pair(e.SecondExpression, e.FirstExpression); }

    public override void Visit(AssignmentSetClause s) => Pair(s.Column, s.NewValue);

    public override void Visit(InsertSpecification s)
    {
        if (s.InsertSource is ValuesInsertSource values)
            foreach (var row in values.RowValues)
                for (int i = 0; i < Math.Min(row.ColumnValues.Count, s.Columns.Count); i++) Pair(s.Columns[i], row.ColumnValues[i]);
    }
}

static class Translator
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly Dictionary<string, string> TypeNames = new(StringComparer.OrdinalIgnoreCase)
    {
        ["DATETIME"] = "timestamp", ["NVARCHAR"] = "varchar",
    };
    /// <summary>
    /// Only these two CONVERT styles are turned into formats; any other style is dropped and the
    /// value is merely cast, unlike SQL Server, which applies each style it defines.
    /// </summary>
    static readonly Dictionary<string, string> Styles = new()
    {
        ["103"] = "DD/MM/YYYY", ["108"] = "HH24:MI:SS",
    };

    sealed record Tk(TSqlTokenType Type, string Text, bool Space);

    /// Runs a batch; returns the results of the statements that ran. error is set when the batch stopped on an error.
    public static List<StatementResult> RunBatch(NpgsqlConnection pg, string sql, Dictionary<string, Variable> vars, out string error)
    {
        var results = new List<StatementResult>();
        error = null;
        var parser = new TSql160Parser(false);
        TSqlFragment fragment;
        IList<ParseError> errors;
        using (var reader = new StringReader(sql))
            fragment = parser.Parse(reader, out errors);
        if (errors.Count > 0)
        {
            var e = errors[0];
            error = $"Incorrect syntax (line {e.Line}, column {e.Column}): {e.Message}";
            return results;
        }
        // The first failing statement ends the whole batch and later statements do not run, unlike
        // SQL Server, where many errors end only the failing statement.
        try
        {
            foreach (var batch in ((TSqlScript)fragment).Batches)
                foreach (var statement in batch.Statements)
                {
                    var r = RunStatement(pg, statement, vars);
                    if (r != null) results.Add(r);
                }
        }
        catch (PostgresException e) { error = e.MessageText; }
        catch (SqlError e) { error = e.Message; }
        catch (NpgsqlException e) { error = e.Message; }
        catch (InvalidCastException e) { error = e.Message; }
        catch (OverflowException e) { error = e.Message; }
        return results;
    }

    static StatementResult RunStatement(NpgsqlConnection pg, TSqlStatement statement, Dictionary<string, Variable> vars)
    {
        switch (statement)
        {
            case DeclareVariableStatement d:
                foreach (var element in d.Declarations)
                {
                    var v = new Variable { PgType = PgType(element.DataType) };
                    vars[VarName(element.VariableName.Value)] = v;
                    if (element.Value != null) v.Value = Evaluate(pg, element.Value, v.PgType, vars);
                }
                return null;
            case SetVariableStatement s when s.Expression != null:
                if (!vars.TryGetValue(VarName(s.Variable.Name), out var target))
                    throw new SqlError($"Must declare the scalar variable \"{s.Variable.Name}\".");
                target.Value = Evaluate(pg, s.Expression, target.PgType, vars);
                return null;
            // SET options and SET TRANSACTION ISOLATION LEVEL are accepted and ignored, unlike SQL
            // Server, which changes the session's behaviour with them.
            case PredicateSetStatement or SetOnOffStatement or SetTransactionIsolationLevelStatement:
                return null;
        }
        statement.Accept(new EmptyDates(pg, vars));
        var tokens = Tokens(statement);
        string text = Emit(tokens, 0, tokens.Count, vars);
        using var cmd = new NpgsqlCommand(text, pg);
        using var reader = cmd.ExecuteReader();
        var result = new StatementResult();
        if (reader.FieldCount > 0)
        {
            var set = new ResultSet();
            var names = ColumnNames(statement);
            for (int i = 0; i < reader.FieldCount; i++)
            {
                set.Names.Add(names != null && names.Count == reader.FieldCount ? names[i] : reader.GetName(i));
                set.Types.Add(reader.GetFieldType(i));
                set.Scales.Add(TypmodScale(reader.GetDataTypeName(i)));
            }
            while (reader.Read())
            {
                var row = new object[reader.FieldCount];
                reader.GetValues(row);
                for (int i = 0; i < row.Length; i++)
                    if (row[i] is decimal m && m.Scale > set.Scales[i]) set.Scales[i] = m.Scale;
                set.Rows.Add(row);
            }
            result.Set = set;
            result.Count = set.Rows.Count;
            result.HasCount = true;
        }
        else
        {
            reader.Close();
            result.Count = Math.Max(0, reader.RecordsAffected);
            result.HasCount = statement is InsertStatement or UpdateStatement or DeleteStatement;
        }
        return result;
    }

    static int TypmodScale(string typeName)
    {
        // e.g. "numeric(18,2)"
        int open = typeName.IndexOf('('), comma = typeName.IndexOf(','), close = typeName.IndexOf(')');
        if (open < 0 || comma < open || close < comma) return 0;
        return int.TryParse(typeName.AsSpan(comma + 1, close - comma - 1), out int s) ? s : 0;
    }

    static object Evaluate(NpgsqlConnection pg, ScalarExpression expression, string pgType, Dictionary<string, Variable> vars)
    {
        var tokens = Tokens(expression);
        string e = Emit(tokens, 0, tokens.Count, vars);
        string sql = pgType == null ? $"SELECT ({e})" : $"SELECT CAST(({e}) AS {pgType})";
        using var cmd = new NpgsqlCommand(sql, pg);
        var value = cmd.ExecuteScalar();
        return value is DBNull ? null : value;
    }

    static string VarName(string name) => name.StartsWith('@') ? name : "@" + name;

    static string PgType(DataTypeReference type)
    {
        if (type is not SqlDataTypeReference t) return null;
        string P(int i, string dflt) => t.Parameters.Count > i ? t.Parameters[i].Value : dflt;
        // A declared type not listed here leaves the variable untyped, so it keeps whatever type
        // its assigned expression yields, unlike SQL Server, which converts every assignment to
        // the declared type.
        return t.SqlDataTypeOption switch
        {
            SqlDataTypeOption.Numeric or SqlDataTypeOption.Decimal => $"numeric({P(0, "18")},{P(1, "0")})",
            SqlDataTypeOption.Int => "integer",
            SqlDataTypeOption.DateTime => "timestamp",
            SqlDataTypeOption.Char or SqlDataTypeOption.VarChar or SqlDataTypeOption.NChar or SqlDataTypeOption.NVarChar => "varchar",
            _ => null,
        };
    }

    /// Column names as the query writes them; null when they cannot be told from the text.
    static List<string> ColumnNames(TSqlStatement statement)
    {
        if (statement is not SelectStatement select) return null;
        var q = select.QueryExpression;
        while (true)
        {
            if (q is BinaryQueryExpression b) q = b.FirstQueryExpression;
            else if (q is QueryParenthesisExpression p) q = p.QueryExpression;
            else break;
        }
        if (q is not QuerySpecification spec) return null;
        var names = new List<string>();
        foreach (var element in spec.SelectElements)
        {
            if (element is not SelectScalarExpression s) return null;
            if (s.ColumnName != null) names.Add(s.ColumnName.Value);
            else if (s.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier != null)
                names.Add(c.MultiPartIdentifier.Identifiers[^1].Value);
            else names.Add("");
        }
        return names;
    }

    static List<Tk> Tokens(TSqlFragment f)
    {
        var list = new List<Tk>();
        bool space = false;
        for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++)
        {
            var t = f.ScriptTokenStream[i];
            switch (t.TokenType)
            {
                case TSqlTokenType.WhiteSpace or TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment or TSqlTokenType.Semicolon:
                    space = true;
                    continue;
                case TSqlTokenType.EndOfFile:
                    continue;
            }
            list.Add(new Tk(t.TokenType, t.Text, space));
            space = false;
        }
        return list;
    }

    static int MatchParen(List<Tk> t, int open, int end)
    {
        int depth = 0;
        for (int i = open; i < end; i++)
        {
            if (t[i].Text == "(") depth++;
            else if (t[i].Text == ")" && --depth == 0) return i;
        }
        throw new SqlError("Incorrect syntax: unbalanced parentheses.");
    }

    static string Emit(List<Tk> t, int start, int end, Dictionary<string, Variable> vars)
    {
        var sb = new StringBuilder();
        for (int i = start; i < end; i++)
        {
            var k = t[i];
            string u = k.Text.ToUpperInvariant();
            string next = i + 1 < end ? t[i + 1].Text : "";
            string prev = i > start ? t[i - 1].Text : "";
            string o;
            if (k.Type == TSqlTokenType.Variable)
            {
                if (!vars.TryGetValue(k.Text, out var v))
                    throw new SqlError($"Must declare the scalar variable \"{k.Text}\".");
                o = Literal(v);
            }
            else if (u == "ISNULL" && next == "(") o = "COALESCE";
            else if (u == "GETDATE" && next == "(" && i + 2 < end && t[i + 2].Text == ")") { o = "LOCALTIMESTAMP"; i += 2; }
            else if (u == "CONVERT" && next == "(")
            {
                int close = MatchParen(t, i + 1, end);
                o = Convert(t, i + 2, close, vars);
                i = close;
            }
            else if (u == "INSERT" && !next.Equals("INTO", StringComparison.OrdinalIgnoreCase)) o = "INSERT INTO";
            else if ((u is "<" or ">" or "!") && (next == "=" || (u == "<" && next == ">") || (u == "!" && next is "<" or ">")))
            {
                o = (u + next) switch { "!<" => ">=", "!>" => "<=", var x => x };
                i++;
            }
            else if (k.Type == TSqlTokenType.UnicodeStringLiteral) o = k.Text.Substring(1);
            else if (k.Type == TSqlTokenType.Identifier && prev != "." && next != "." && TypeNames.TryGetValue(u, out var mapped)) o = mapped;
            else o = k.Text;
            if (k.Space && sb.Length > 0) sb.Append(' ');
            sb.Append(o);
        }
        return sb.ToString();
    }

    static string Convert(List<Tk> t, int start, int close, Dictionary<string, Variable> vars)
    {
        var args = new List<(int, int)>();
        int depth = 0, from = start;
        for (int i = start; i < close; i++)
        {
            if (t[i].Text == "(") depth++;
            else if (t[i].Text == ")") depth--;
            else if (t[i].Text == "," && depth == 0) { args.Add((from, i)); from = i + 1; }
        }
        args.Add((from, close));
        if (args.Count < 2) throw new SqlError("Incorrect syntax near 'CONVERT'.");
        string type = Emit(t, args[0].Item1, args[0].Item2, vars);
        string x = Emit(t, args[1].Item1, args[1].Item2, vars);
        string style = args.Count > 2 ? Emit(t, args[2].Item1, args[2].Item2, vars).Trim() : null;
        bool toDate = type.StartsWith("timestamp", StringComparison.OrdinalIgnoreCase) || type.StartsWith("date", StringComparison.OrdinalIgnoreCase);
        if (style != null && !toDate && Styles.TryGetValue(style, out var format))
            return $"to_char({x}, '{format}')";
        return $"CAST({x} AS {type})";
    }

    static string Literal(Variable v)
    {
        object x = v.Value;
        bool typedDate = v.PgType == "timestamp";
        switch (x)
        {
            case null or DBNull:
                return typedDate ? "CAST(NULL AS timestamp)" : "NULL";
            case string s:
                return "'" + s.Replace("'", "''") + "'";
            case bool b:
                return b ? "1" : "0";
            case DateTime d:
                string q = "'" + d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv) + "'";
                return typedDate ? q + "::timestamp" : q;
            case double or float:
                string r = ((IFormattable)x).ToString("R", Inv);
                return r.StartsWith('-') ? "(" + r + ")" : r;
            case IFormattable f:
                string n = f.ToString(null, Inv);
                return n.StartsWith('-') ? "(" + n + ")" : n;
            default:
                return "'" + x.ToString().Replace("'", "''") + "'";
        }
    }
}
