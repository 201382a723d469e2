// Stand-in for Microsoft SQL Server (see Program.cs): the T-SQL side. It runs the subset of T-SQL that the
// product's code and its database script use on SQLite: each database is one SQLite file, stored procedures
// are kept as their CREATE PROCEDURE text and interpreted here; single statements are rewritten into
// SQLite's dialect and run by Microsoft.Data.Sqlite.
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public enum K { Word, Var, Str, Num, Sym, Quoted }

public sealed class Tok
{
    public K Kind; public string Text; public string U;
    public Tok(K k, string t) { Kind = k; Text = t; U = k == K.Word ? t.ToUpperInvariant() : t; }
    public bool Is(string w) => Kind == K.Word && U == w;
    public bool IsSym(string s) => Kind == K.Sym && Text == s;
    public override string ToString() => Text;
}

public sealed class SqlError : Exception
{
    public int Number; public byte Class; public byte State;
    public SqlError(int number, string msg, byte cls = 16, byte state = 1) : base(msg) { Number = number; Class = cls; State = state; }
}

public sealed class Column { public string Name; public string Type; }

/// <summary>What a call sends back, in order: result sets, row counts, errors, a change of database.</summary>
public abstract class Output { }
public sealed class ResultSet : Output { public List<Column> Columns = new(); public List<object[]> Rows = new(); }
public sealed class Count : Output { public long Rows; public bool Select; }
public sealed class ErrorOut : Output { public SqlError Error; }
public sealed class DbChange : Output { public string Old, New; }

/// <summary>A declared variable or procedure parameter and its T-SQL type.</summary>
public sealed class Var
{
    public string Name; public string Type; public object Value; public bool Output; public List<Tok> Default;
}

public static class Lexer
{
    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0;
        while (i < s.Length)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? s.Length : e + 2; continue; }
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\''))
            {
                if (c != '\'') i++;
                var sb = new StringBuilder(); i++;
                while (i < s.Length)
                {
                    if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(K.Str, sb.ToString())); continue;
            }
            if (c == '[') { int e = s.IndexOf(']', i); r.Add(new Tok(K.Quoted, s.Substring(i + 1, e - i - 1))); i = e + 1; continue; }
            if (c == '"') { int e = s.IndexOf('"', i + 1); r.Add(new Tok(K.Quoted, s.Substring(i + 1, e - i - 1))); i = e + 1; continue; }
            if (c == '@')
            {
                int j = i + 1; while (j < s.Length && (char.IsLetterOrDigit(s[j]) || s[j] == '_' || s[j] == '@' || s[j] == '#')) j++;
                r.Add(new Tok(K.Var, s.Substring(i, j - i).ToLowerInvariant())); i = j; continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
            {
                int j = i; while (j < s.Length && (char.IsDigit(s[j]) || s[j] == '.')) j++;
                r.Add(new Tok(K.Num, s.Substring(i, j - i))); i = j; continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '#')
            {
                int j = i; while (j < s.Length && (char.IsLetterOrDigit(s[j]) || s[j] == '_' || s[j] == '#' || s[j] == '$')) j++;
                r.Add(new Tok(K.Word, s.Substring(i, j - i))); i = j; continue;
            }
            string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
            if (two == "<=" || two == ">=" || two == "<>" || two == "!=") { r.Add(new Tok(K.Sym, two)); i += 2; continue; }
            r.Add(new Tok(K.Sym, c.ToString())); i++;
        }
        return r;
    }
}

public sealed class Proc { public string Name; public List<Var> Params = new(); public List<Stmt> Body; }

public abstract class Stmt { }
public sealed class Block : Stmt { public List<Stmt> Items = new(); }
public sealed class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
public sealed class WhileStmt : Stmt { public List<Tok> Cond; public Stmt Body; }
public sealed class DeclareStmt : Stmt { public List<Var> Vars = new(); }
public sealed class SetStmt : Stmt { public string Name; public List<Tok> Expr; }
public sealed class ReturnStmt : Stmt { public List<Tok> Expr; }
public sealed class RaiseStmt : Stmt { public List<List<Tok>> Args; }
public sealed class ExecStmt : Stmt { public string Name; public List<(string name, List<Tok> expr, bool output)> Args = new(); }
public sealed class SqlStmt : Stmt { public List<Tok> Toks; public string Kind; }
public sealed class UseStmt : Stmt { public string Db; }
public sealed class CreateProcStmt : Stmt { public string Name; public string Text; }
public sealed class Noop : Stmt { }

public static class Parser
{
    static readonly HashSet<string> Starts = new() { "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "WHILE", "BEGIN", "END", "RETURN", "RAISERROR", "EXEC", "EXECUTE", "PRINT", "TRUNCATE", "CREATE", "DROP", "USE", "ALTER" };

    public static List<Stmt> ParseBatch(string text)
    {
        var t = Lexer.Lex(text);
        int i = 0;
        var list = new List<Stmt>();
        // A batch that starts with a bare procedure name calls it, as sp_attach_db @dbname = ... does.
        if (t.Count > 0 && (t[0].Kind == K.Word || t[0].Kind == K.Quoted) && !Starts.Contains(t[0].U) && t[0].U != "WITH")
            list.Add(ParseExec(t, ref i));
        while (i < t.Count)
        {
            if (t[i].IsSym(";")) { i++; continue; }
            if (t[i].Is("CREATE") && i + 1 < t.Count && (t[i + 1].Is("PROCEDURE") || t[i + 1].Is("PROC")))
            {
                i += 2;
                list.Add(new CreateProcStmt { Name = ObjectName(t, ref i), Text = text });
                i = t.Count; continue;
            }
            list.Add(ParseStmt(t, ref i));
        }
        return list;
    }

    public static Proc ParseProc(string text)
    {
        var t = Lexer.Lex(text);
        int i = 0;
        while (!(t[i].Is("PROCEDURE") || t[i].Is("PROC"))) i++;
        i++;
        var p = new Proc { Name = ObjectName(t, ref i) };
        bool paren = t[i].IsSym("(");
        if (paren) i++;
        while (i < t.Count && !t[i].Is("AS") && !(paren && t[i].IsSym(")")))
        {
            if (t[i].IsSym(",")) { i++; continue; }
            var v = new Var { Name = t[i].Text }; i++;
            if (t[i].Is("AS")) i++;
            v.Type = ParseType(t, ref i);
            if (i < t.Count && t[i].IsSym("="))
            {
                i++; v.Default = new List<Tok>();
                if (t[i].IsSym("-")) { v.Default.Add(t[i]); i++; }
                v.Default.Add(t[i]); i++;
            }
            if (i < t.Count && (t[i].Is("OUTPUT") || t[i].Is("OUT"))) { v.Output = true; i++; }
            p.Params.Add(v);
        }
        if (paren) i++;
        i++; // AS
        p.Body = new List<Stmt>();
        while (i < t.Count) { if (t[i].IsSym(";")) { i++; continue; } p.Body.Add(ParseStmt(t, ref i)); }
        return p;
    }

    public static string ObjectName(List<Tok> t, ref int i)
    {
        string name = t[i].Text; i++;
        while (i + 1 < t.Count && t[i].IsSym(".")) { name = t[i + 1].Text; i += 2; }
        return name;
    }

    public static string ParseType(List<Tok> t, ref int i)
    {
        string type = t[i].Text.ToLowerInvariant(); i++;
        if (i < t.Count && t[i].IsSym("("))
        {
            while (!t[i].IsSym(")")) { type += t[i].Text; i++; }
            type += ")"; i++;
        }
        return type;
    }

    static Stmt ParseStmt(List<Tok> t, ref int i)
    {
        var w = t[i];
        switch (w.Kind == K.Word ? w.U : "")
        {
            case "BEGIN":
                // BEGIN TRAN, COMMIT and ROLLBACK do nothing here. Each statement takes effect at
                // once, and a ROLLBACK undoes nothing, where SQL Server would undo the work done
                // since BEGIN TRAN.
                if (i + 1 < t.Count && (t[i + 1].Is("TRAN") || t[i + 1].Is("TRANSACTION"))) { i += 2; return new Noop(); }
                {
                    i++;
                    var b = new Block();
                    while (i < t.Count && !t[i].Is("END")) { if (t[i].IsSym(";")) { i++; continue; } b.Items.Add(ParseStmt(t, ref i)); }
                    i++;
                    return b;
                }
            case "COMMIT": case "ROLLBACK":
                i++; if (i < t.Count && (t[i].Is("TRAN") || t[i].Is("TRANSACTION"))) i++;
                return new Noop();
            case "IF":
                {
                    i++;
                    var s = new IfStmt { Cond = Until(t, ref i, null) };
                    s.Then = ParseStmt(t, ref i);
                    while (i < t.Count && t[i].IsSym(";")) i++;
                    if (i < t.Count && t[i].Is("ELSE")) { i++; s.Else = ParseStmt(t, ref i); }
                    return s;
                }
            case "WHILE":
                {
                    i++;
                    var s = new WhileStmt { Cond = Until(t, ref i, null) };
                    s.Body = ParseStmt(t, ref i);
                    return s;
                }
            case "DECLARE":
                {
                    i++;
                    var d = new DeclareStmt();
                    while (true)
                    {
                        var v = new Var { Name = t[i].Text }; i++;
                        if (t[i].Is("AS")) i++;
                        v.Type = ParseType(t, ref i);
                        if (i < t.Count && t[i].IsSym("=")) { i++; v.Default = Until(t, ref i, ","); }
                        d.Vars.Add(v);
                        if (i < t.Count && t[i].IsSym(",")) { i++; continue; }
                        break;
                    }
                    return d;
                }
            case "SET":
                i++;
                if (t[i].Kind == K.Var)
                {
                    var s = new SetStmt { Name = t[i].Text }; i += 2;
                    s.Expr = Until(t, ref i, null);
                    return s;
                }
                // SET NOCOUNT ON, SET IDENTITY_INSERT t ON and the like change nothing here.
                while (i < t.Count && !(t[i].Is("ON") || t[i].Is("OFF"))) i++;
                i++;
                // SET NOCOUNT ON is ignored, so row counts still appear in the output where SQL
                // Server would leave them out.
                return new Noop();
            case "RETURN":
                {
                    i++;
                    var s = new ReturnStmt();
                    if (i < t.Count && !(t[i].Kind == K.Word && Starts.Contains(t[i].U)) && !t[i].IsSym(";")) s.Expr = Until(t, ref i, null);
                    return s;
                }
            case "RAISERROR":
                {
                    i++;
                    var all = Until(t, ref i, null);
                    var args = SplitTop(all.GetRange(1, all.Count - 2));
                    return new RaiseStmt { Args = args };
                }
            case "PRINT":
                // The PRINT expression is skipped without being evaluated and no message is sent,
                // where SQL Server sends the text to the client as an informational message.
                i++; Until(t, ref i, null); return new Noop();
            case "EXEC": case "EXECUTE":
                i++; return ParseExec(t, ref i);
            case "USE":
                i++; { var u = new UseStmt { Db = t[i].Text }; i++; return u; }
            default:
                {
                    int start = i;
                    string kind = w.U;
                    i++;
                    int depth = 0, cases = 0; bool seenSelect = false, seenSet = false;
                    while (i < t.Count)
                    {
                        var x = t[i];
                        if (x.IsSym("(")) depth++;
                        else if (x.IsSym(")")) { if (depth == 0) break; depth--; }
                        else if (depth == 0)
                        {
                            if (x.IsSym(";")) break;
                            if (x.Is("CASE")) cases++;
                            else if (x.Is("END") && cases > 0) cases--;
                            else if (x.Is("VALUES")) seenSelect = true;
                            else if (cases == 0 && x.Kind == K.Word && Starts.Contains(x.U))
                            {
                                var prev = t[i - 1];
                                // WITH name (...) AS (...) runs the statement that follows it.
                                if (kind == "WITH" && x.U is "SELECT" or "INSERT" or "UPDATE" or "DELETE") kind = x.U;
                                else if (x.U == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) { }
                                else if (x.U == "SELECT" && kind == "INSERT" && !seenSelect) seenSelect = true;
                                else if (x.U == "SET" && kind == "UPDATE" && !seenSet) seenSet = true;
                                else if (x.U == "DELETE" && (kind == "CREATE" || kind == "ALTER")) { }
                                else break;
                            }
                        }
                        i++;
                    }
                    return new SqlStmt { Toks = t.GetRange(start, i - start), Kind = kind };
                }
        }
    }

    static ExecStmt ParseExec(List<Tok> t, ref int i)
    {
        if (t[i].Kind == K.Var && t[i + 1].IsSym("=")) i += 2;
        var e = new ExecStmt { Name = ObjectName(t, ref i) };
        var all = Until(t, ref i, null);
        foreach (var a in SplitTop(all))
        {
            if (a.Count == 0) continue;
            string name = null; int s = 0;
            if (a.Count > 2 && a[0].Kind == K.Var && a[1].IsSym("=")) { name = a[0].Text; s = 2; }
            bool output = a[^1].Is("OUTPUT") || a[^1].Is("OUT");
            e.Args.Add((name, a.GetRange(s, a.Count - s - (output ? 1 : 0)), output));
        }
        return e;
    }

    /// <summary>Tokens up to the next statement at depth 0 (or a depth-0 comma when stop is ",").</summary>
    static List<Tok> Until(List<Tok> t, ref int i, string stop)
    {
        int start = i, depth = 0, cases = 0;
        while (i < t.Count)
        {
            var x = t[i];
            if (x.IsSym("(")) depth++;
            else if (x.IsSym(")")) { if (depth == 0) break; depth--; }
            else if (depth == 0)
            {
                if (x.IsSym(";") || (stop != null && x.IsSym(stop))) break;
                if (x.Is("CASE")) cases++;
                else if (x.Is("END") && cases > 0) cases--;
                else if (cases == 0 && x.Kind == K.Word && Starts.Contains(x.U) && i > start) break;
            }
            i++;
        }
        return t.GetRange(start, i - start);
    }

    public static List<List<Tok>> SplitTop(List<Tok> t)
    {
        var r = new List<List<Tok>> { new() };
        int depth = 0;
        foreach (var x in t)
        {
            if (x.IsSym("(")) depth++;
            if (x.IsSym(")")) depth--;
            if (depth == 0 && x.IsSym(",")) { r.Add(new List<Tok>()); continue; }
            r[^1].Add(x);
        }
        return r;
    }
}

/// <summary>Signals RETURN out of a procedure or batch.</summary>
sealed class ReturnSignal : Exception { public long Value; }

public sealed class Session : IDisposable
{
    public readonly Server Server;
    public string Database;
    public string Login;
    SqliteConnection conn;
    readonly HashSet<string> attached = new(StringComparer.OrdinalIgnoreCase);
    long rowCount;

    public Session(Server server, string login, string database)
    {
        Server = server; Login = login;
        Open(database);
    }

    public void Dispose() => conn?.Dispose();

    void Open(string database)
    {
        string path = Server.DatabasePath(database);
        if (!File.Exists(path)) throw new SqlError(911, $"Database '{database}' does not exist. Make sure that the name is entered correctly.");
        conn?.Dispose();
        conn = Server.OpenFile(path);
        attached.Clear();
        Database = database;
    }

    // ---------------------------------------------------------------- batches and calls
    public List<Output> RunBatch(string text, Dictionary<string, Var> vars = null)
    {
        var outs = new List<Output>();
        try
        {
            var stmts = Parser.ParseBatch(text);
            var scope = vars ?? new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
            // A SQLite failure, such as a duplicate key, is reported as error 50000 with SQLite's
            // text rather than SQL Server's own number (2627 for that case). Any error here also
            // ends the rest of the batch, where SQL Server goes on after a statement-level error
            // like that.
            try { foreach (var s in stmts) Run(s, scope, outs); }
            catch (ReturnSignal) { }
        }
        catch (SqlError e) { outs.Add(new ErrorOut { Error = e }); }
        catch (SqliteException e) { outs.Add(new ErrorOut { Error = new SqlError(50000, e.Message) }); }
        return outs;
    }

    /// <summary>Runs a stored procedure with the parameters sent by name; returns its status.</summary>
    public long CallProc(string name, Dictionary<string, object> args, List<Output> outs, Dictionary<string, object> outValues)
    {
        try
        {
            string bare = name.Contains('.') ? name.Substring(name.LastIndexOf('.') + 1) : name;
            bare = bare.Trim('[', ']');
            if (Server.SystemProc(this, bare, args, outs)) return 0;
            var proc = Server.FindProc(conn, Database, bare) ?? throw new SqlError(2812, $"Could not find stored procedure '{bare}'.");
            var scope = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
            foreach (var p in proc.Params)
            {
                var v = new Var { Name = p.Name, Type = p.Type, Output = p.Output };
                if (args.TryGetValue(p.Name, out var value)) v.Value = Coerce(value, p.Type);
                else if (p.Default != null) v.Value = Coerce(Eval(p.Default, scope), p.Type);
                else throw new SqlError(201, $"Procedure or function '{bare}' expects parameter '{p.Name}', which was not supplied.");
                scope[p.Name] = v;
            }
            foreach (var k in args.Keys)
                if (!scope.ContainsKey(k)) throw new SqlError(8145, $"{k} is not a parameter for procedure {bare}.");
            long status = 0;
            try { foreach (var s in proc.Body) Run(s, scope, outs); }
            catch (ReturnSignal r) { status = r.Value; }
            foreach (var p in proc.Params) if (p.Output) outValues[p.Name] = scope[p.Name].Value;
            return status;
        }
        catch (SqlError e) { outs.Add(new ErrorOut { Error = e }); return 0; }
        catch (SqliteException e) { outs.Add(new ErrorOut { Error = new SqlError(50000, e.Message) }); return 0; }
    }

    /// <summary>sp_executesql: the statement with its declared parameters.</summary>
    public List<Output> RunParameterised(string stmt, string decl, Dictionary<string, object> args, Dictionary<string, object> outValues)
    {
        var scope = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
        if (!string.IsNullOrEmpty(decl))
        {
            var t = Lexer.Lex(decl); int i = 0;
            while (i < t.Count)
            {
                if (t[i].IsSym(",")) { i++; continue; }
                var v = new Var { Name = t[i].Text }; i++;
                v.Type = Parser.ParseType(t, ref i);
                if (i < t.Count && (t[i].Is("OUTPUT") || t[i].Is("OUT"))) { v.Output = true; i++; }
                // A declared parameter that was not passed is simply null here, where
                // sp_executesql in SQL Server stops with an error that the parameter was not
                // supplied.
                args.TryGetValue(v.Name, out var value);
                v.Value = Coerce(value, v.Type);
                scope[v.Name] = v;
            }
        }
        var outs = RunBatch(stmt, scope);
        foreach (var v in scope.Values) if (v.Output) outValues[v.Name] = v.Value;
        return outs;
    }

    void Run(Stmt s, Dictionary<string, Var> vars, List<Output> outs)
    {
        switch (s)
        {
            case Block b: foreach (var x in b.Items) Run(x, vars, outs); break;
            case Noop: break;
            case IfStmt f:
                if (Truth(f.Cond, vars)) Run(f.Then, vars, outs);
                else if (f.Else != null) Run(f.Else, vars, outs);
                break;
            case WhileStmt w:
                for (int n = 0; Truth(w.Cond, vars); n++)
                {
                    // SQL Server sets no such limit on WHILE; here the loop stops with error 50000
                    // after 1,000,000 rounds.
                    if (n > 1000000) throw new SqlError(50000, "WHILE loop ran too long");
                    Run(w.Body, vars, outs);
                }
                break;
            case DeclareStmt d:
                foreach (var v in d.Vars)
                    vars[v.Name] = new Var { Name = v.Name, Type = v.Type, Value = v.Default == null ? null : Coerce(Eval(v.Default, vars), v.Type) };
                break;
            case SetStmt st:
                {
                    var v = Lookup(vars, st.Name);
                    v.Value = Coerce(Eval(st.Expr, vars), v.Type);
                    break;
                }
            case ReturnStmt r:
                throw new ReturnSignal { Value = r.Expr == null ? 0 : Convert.ToInt64(Eval(r.Expr, vars) ?? 0L) };
            case RaiseStmt re:
                {
                    string msg = Convert.ToString(Eval(re.Args[0], vars), CultureInfo.InvariantCulture) ?? "";
                    var fmt = re.Args.Skip(3).Select(a => Eval(a, vars)).ToList();
                    int k = 0;
                    // Every RAISERROR gets number 50000, and only %s and %d are filled in, in
                    // order, with no width or precision. A numeric message id becomes the message
                    // text itself instead of being looked up.
                    msg = System.Text.RegularExpressions.Regex.Replace(msg, "%[sd]", m => k < fmt.Count ? Convert.ToString(fmt[k++], CultureInfo.InvariantCulture) : m.Value);
                    byte cls = Convert.ToByte(Eval(re.Args[1], vars));
                    byte state = re.Args.Count > 2 ? Convert.ToByte(Eval(re.Args[2], vars)) : (byte)1;
                    outs.Add(new ErrorOut { Error = new SqlError(50000, msg, cls, state) });
                    break;
                }
            case ExecStmt e:
                {
                    var args = new Dictionary<string, object>();
                    var proc = Server.SystemProcNames.Contains(e.Name) ? null : Server.FindProc(conn, Database, e.Name);
                    for (int n = 0; n < e.Args.Count; n++)
                    {
                        var a = e.Args[n];
                        string pname = a.name ?? (proc != null ? proc.Params[n].Name : "#" + n);
                        args[pname] = Eval(a.expr, vars);
                    }
                    var outVals = new Dictionary<string, object>();
                    int errors = outs.Count(o => o is ErrorOut);
                    CallProc(e.Name, args, outs, outVals);
                    foreach (var a in e.Args)
                        if (a.output && a.expr.Count == 1 && a.expr[0].Kind == K.Var && outVals.TryGetValue(a.name, out var ov))
                            Lookup(vars, a.expr[0].Text).Value = ov;
                    var err = outs.Skip(errors).OfType<ErrorOut>().FirstOrDefault(x => x.Error.Class > 10);
                    if (err != null && err.Error.Number != 50000) { outs.Remove(err); throw err.Error; }
                    break;
                }
            case UseStmt u:
                {
                    string old = Database;
                    Open(u.Db);
                    outs.Add(new DbChange { Old = old, New = u.Db });
                    break;
                }
            case CreateProcStmt cp:
                Server.StoreProc(conn, Database, cp.Name, cp.Text);
                break;
            case SqlStmt q:
                RunSql(q.Toks, q.Kind, vars, outs);
                break;
        }
    }

    static Var Lookup(Dictionary<string, Var> vars, string name) =>
        vars.TryGetValue(name, out var v) ? v : throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");

    // ---------------------------------------------------------------- statements
    /// <summary>kind: the statement's first word, or for WITH ... the statement that follows the WITH.</summary>
    void RunSql(List<Tok> t, string kind, Dictionary<string, Var> vars, List<Output> outs)
    {
        if (kind == "TRUNCATE")
        {
            int i = 2; string table = Parser.ObjectName(t, ref i);
            Exec($"DELETE FROM \"{table}\"", null);
            try { Exec($"DELETE FROM sqlite_sequence WHERE name = '{table.Replace("'", "''")}'", null); } catch (SqliteException) { }
            return;
        }
        if (kind == "CREATE" && t[1].Is("TABLE")) { Exec(CreateTable(t), null); return; }
        if (kind == "CREATE" && t[1].Is("DATABASE"))
        {
            Server.CreateDatabase(t[2].Text);
            return;
        }
        if (kind == "DROP" && t[1].Is("DATABASE"))
        {
            Server.DropDatabase(t[2].Text);
            return;
        }
        if (kind == "SELECT")
        {
            int i = 1;
            if (t[i].Is("DISTINCT")) i++;
            if (t[i].Is("TOP")) i += t[i + 1].IsSym("(") ? 4 : 2;
            if (i + 1 < t.Count && t[i].Kind == K.Var && t[i + 1].IsSym("="))
            {
                SelectInto(t, i, vars);
                return;
            }
            var rs = Query(t, vars);
            outs.Add(rs);
            rowCount = rs.Rows.Count;
            outs.Add(new Count { Rows = rowCount, Select = true });
            return;
        }
        var (sql, ps) = Translate(t, vars);
        rowCount = Exec(sql, ps);
        if (kind is "INSERT" or "UPDATE" or "DELETE") outs.Add(new Count { Rows = rowCount });
    }

    /// <summary>SELECT @a = x, @b = y FROM ...: the last row read sets the variables.</summary>
    void SelectInto(List<Tok> t, int listStart, Dictionary<string, Var> vars)
    {
        int depth = 0, end = listStart;
        while (end < t.Count && !(depth == 0 && (t[end].Is("FROM") || t[end].Is("WHERE") || t[end].Is("ORDER") || t[end].Is("GROUP"))))
        {
            if (t[end].IsSym("(")) depth++;
            if (t[end].IsSym(")")) depth--;
            end++;
        }
        var names = new List<string>();
        var q = new List<Tok>(t.GetRange(0, listStart));
        foreach (var item in Parser.SplitTop(t.GetRange(listStart, end - listStart)))
        {
            names.Add(item[0].Text);
            if (q.Count > listStart) q.Add(new Tok(K.Sym, ","));
            q.AddRange(item.Skip(2));
        }
        q.AddRange(t.Skip(end));
        var rs = Query(q, vars);
        rowCount = rs.Rows.Count;
        if (rs.Rows.Count == 0) return;
        var last = rs.Rows[^1];
        for (int n = 0; n < names.Count; n++)
        {
            var v = Lookup(vars, names[n]);
            v.Value = Coerce(last[n], v.Type);
        }
    }

    ResultSet Query(List<Tok> t, Dictionary<string, Var> vars)
    {
        var (sql, ps) = Translate(t, vars);
        using var cmd = Command(sql, ps);
        using var r = cmd.ExecuteReader();
        var rs = new ResultSet();
        // Table columns keep their declared T-SQL type (identity columns are bigint); expressions take the
        // type of their values.
        var decl = new string[r.FieldCount];
        var schema = r.GetSchemaTable();
        for (int n = 0; n < r.FieldCount; n++)
        {
            var c = schema.Rows[n];
            if (c["BaseColumnName"] is not string b || b.Length == 0) continue;
            decl[n] = c["IsAutoIncrement"] is true ? "bigint" : c["DataTypeName"] as string;
        }
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            for (int n = 0; n < row.Length; n++) row[n] = r.IsDBNull(n) ? null : r.GetValue(n);
            rs.Rows.Add(row);
        }
        for (int n = 0; n < r.FieldCount; n++)
            rs.Columns.Add(new Column { Name = r.GetName(n), Type = decl[n] == null ? TypeOfValues(rs.Rows, n) : decl[n].ToLowerInvariant() });
        return rs;
    }

    static string TypeOfValues(List<object[]> rows, int n)
    {
        string type = null;
        foreach (var row in rows)
        {
            switch (row[n])
            {
                case null: break;
                case long l: if (type == null || type == "int") type = l is >= int.MinValue and <= int.MaxValue ? "int" : "bigint"; break;
                case double: type = "float"; break;
                case byte[]: type = "varbinary"; break;
                default: return "nvarchar";
            }
        }
        return type ?? "int";
    }

    long Exec(string sql, Dictionary<string, object> ps)
    {
        using var cmd = Command(sql, ps);
        return cmd.ExecuteNonQuery();
    }

    SqliteCommand Command(string sql, Dictionary<string, object> ps)
    {
        Server.Log(sql);
        var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        if (ps != null) foreach (var p in ps) cmd.Parameters.AddWithValue(p.Key, p.Value ?? DBNull.Value);
        return cmd;
    }

    bool Truth(List<Tok> cond, Dictionary<string, Var> vars)
    {
        var t = new List<Tok> { new(K.Word, "CASE"), new(K.Word, "WHEN"), new(K.Sym, "(") };
        t.AddRange(cond);
        t.AddRange(new[] { new Tok(K.Sym, ")"), new(K.Word, "THEN"), new(K.Num, "1"), new(K.Word, "ELSE"), new(K.Num, "0"), new(K.Word, "END") });
        return Convert.ToInt64(Eval(t, vars)) == 1;
    }

    object Eval(List<Tok> expr, Dictionary<string, Var> vars)
    {
        if (expr.Count == 1)
        {
            var x = expr[0];
            if (x.Kind == K.Var && !x.Text.StartsWith("@@")) return Lookup(vars, x.Text).Value;
            if (x.Kind == K.Str) return x.Text;
            if (x.Kind == K.Num) return x.Text.Contains('.') ? double.Parse(x.Text, CultureInfo.InvariantCulture) : long.Parse(x.Text, CultureInfo.InvariantCulture);
            if (x.Is("NULL")) return null;
        }
        var t = new List<Tok> { new(K.Word, "SELECT") };
        t.AddRange(expr);
        var rs = Query(t, vars);
        return rs.Rows.Count == 0 ? null : rs.Rows[0][0];
    }

    // ---------------------------------------------------------------- T-SQL to SQLite
    static readonly HashSet<string> StringTypes = new() { "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname" };

    static string BaseType(string type)
    {
        if (type == null) return "";
        int p = type.IndexOf('(');
        return (p < 0 ? type : type.Substring(0, p)).Trim().ToLowerInvariant();
    }

    bool IsStringOperand(Tok x, Dictionary<string, Var> vars)
    {
        if (x == null) return false;
        if (x.Kind == K.Str) return true;
        if (x.Kind == K.Var && vars.TryGetValue(x.Text, out var v)) return StringTypes.Contains(BaseType(v.Type));
        if (x.Kind is K.Word or K.Quoted) return Server.StringColumns(conn, Database).Contains(x.Text);
        return false;
    }

    public (string, Dictionary<string, object>) Translate(List<Tok> t, Dictionary<string, Var> vars)
    {
        var sb = new StringBuilder();
        var ps = new Dictionary<string, object>();
        var tops = new Stack<(int depth, string n)>();
        int depth = 0;
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            string o;
            if ((i == 0 || t[0].Is("WITH")) && x.Is("INSERT") && !t[i + 1].Is("INTO")) o = "INSERT INTO";
            else if (i == 0 && x.Is("DELETE") && !t[1].Is("FROM")) o = "DELETE FROM";
            else if (x.Is("TOP"))
            {
                if (t[i + 1].IsSym("(")) { tops.Push((depth, Literal(t[i + 2], vars))); i += 3; }
                else { tops.Push((depth, Literal(t[i + 1], vars))); i += 1; }
                continue;
            }
            else if (x.IsSym("("))
            {
                depth++; o = "(";
                if (i > 0 && (t[i - 1].Is("DATEADD") || t[i - 1].Is("DATEDIFF") || t[i - 1].Is("DATEPART")) && t[i + 1].Kind == K.Word)
                { o = "('" + t[i + 1].Text.ToLowerInvariant() + "'"; i++; }
            }
            else if (x.IsSym(")"))
            {
                if (tops.Count > 0 && tops.Peek().depth == depth) sb.Append(" LIMIT " + tops.Pop().n);
                depth--; o = ")";
            }
            else if (x.IsSym("+") && (IsStringOperand(i > 0 ? t[i - 1] : null, vars) || IsStringOperand(i + 1 < t.Count ? t[i + 1] : null, vars))) o = "||";
            else if (x.IsSym("!=")) o = "<>";
            else if ((x.Kind is K.Word or K.Quoted) && i + 2 < t.Count && t[i + 1].IsSym(".") && (t[i + 2].IsSym(".") || t[i + 2].Is("DBO")) && !x.Is("DBO"))
            {
                // db..table and db.dbo.table: the other database is attached under its own name.
                o = Schema(x.Text) + ".";
                i += 2;
            }
            else if (x.Is("DBO") && i + 1 < t.Count && t[i + 1].IsSym(".")) { i++; continue; }
            else if (x.Kind == K.Var)
            {
                string key = x.Text.ToUpperInvariant();
                // last_insert_rowid() gives 0 rather than NULL before any insert on this
                // connection. It also sees rows inserted by a procedure called with EXEC, which
                // SCOPE_IDENTITY() in SQL Server does not.
                if (key == "@@IDENTITY") o = "last_insert_rowid()";
                else if (key == "@@ROWCOUNT") o = rowCount.ToString(CultureInfo.InvariantCulture);
                else if (key == "@@ERROR") o = "0";
                else
                {
                    var v = Lookup(vars, x.Text);
                    string pn = "@v_" + x.Text.Substring(1).Replace("@", "_").Replace("#", "_");
                    ps[pn] = Param(v.Value);
                    o = pn;
                }
            }
            else if (x.Kind == K.Str) o = "'" + x.Text.Replace("'", "''") + "'";
            else if (x.Kind == K.Quoted) o = "\"" + x.Text + "\"";
            else if (x.Is("GETDATE") && t[i + 1].IsSym("(")) { o = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"; i += 2; }
            else if (x.Is("SCOPE_IDENTITY") && t[i + 1].IsSym("(")) { o = "last_insert_rowid()"; i += 2; }
            else if (x.Is("ISNULL")) o = "ifnull";
            else if (x.Is("NEWID") && t[i + 1].IsSym("(")) { o = "random()"; i += 2; }
            else if (x.Is("LEN")) o = "length";
            else if (x.Is("CLUSTERED") || x.Is("NONCLUSTERED")) continue;
            else o = x.Text;
            if (sb.Length > 0 && o != "," && o != ")" && o != "." && !(sb[^1] == '.' || sb[^1] == '(')) sb.Append(' ');
            sb.Append(o);
        }
        while (tops.Count > 0) sb.Append(" LIMIT " + tops.Pop().n);
        return (sb.ToString(), ps);
    }

    string Literal(Tok x, Dictionary<string, Var> vars)
    {
        if (x.Kind == K.Var) { var v = Lookup(vars, x.Text); return Convert.ToString(v.Value, CultureInfo.InvariantCulture); }
        return x.Text;
    }

    string Schema(string db)
    {
        if (db.Equals(Database, StringComparison.OrdinalIgnoreCase)) return "main";
        if (!attached.Contains(db))
        {
            string path = Server.DatabasePath(db);
            if (!File.Exists(path)) throw new SqlError(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.");
            Exec($"ATTACH DATABASE '{path.Replace("'", "''")}' AS \"{db}\"", null);
            attached.Add(db);
        }
        return "\"" + db + "\"";
    }

    /// <summary>CREATE TABLE: IDENTITY columns become SQLite's autoincrementing rowid (declared "integer"),
    /// text columns compare without case as SQL Server's default collation does.</summary>
    string CreateTable(List<Tok> t)
    {
        int i = 2; string name = Parser.ObjectName(t, ref i);
        int open = i;
        var body = t.GetRange(open + 1, t.Count - open - 2);
        var defs = new List<string>();
        foreach (var def in Parser.SplitTop(body))
        {
            if (def.Count == 0) continue;
            if (def[0].Is("CONSTRAINT") || def[0].Is("PRIMARY") || def[0].Is("UNIQUE"))
            {
                var d = def[0].Is("CONSTRAINT") ? def.Skip(2).ToList() : def;
                defs.Add(Translate(d, new()).Item1);
                continue;
            }
            int j = 1;
            string type = Parser.ParseType(def, ref j);
            var rest = def.Skip(j).ToList();
            int id = rest.FindIndex(x => x.Is("IDENTITY"));
            if (id >= 0)
            {
                int len = id + 1 < rest.Count && rest[id + 1].IsSym("(") ? rest.FindIndex(id, x => x.IsSym(")")) - id + 1 : 1;
                // The seed and increment of IDENTITY(seed, increment) are dropped, so numbering
                // starts at 1 and steps by 1. The column also becomes the primary key even where
                // the T-SQL declared none.
                rest.RemoveRange(id, len);
                int pk = rest.FindIndex(x => x.Is("PRIMARY"));
                if (pk >= 0) rest.RemoveRange(pk, 2);
                defs.Add($"\"{def[0].Text}\" integer PRIMARY KEY AUTOINCREMENT " + Translate(rest, new()).Item1);
                continue;
            }
            // NOCASE folds only ASCII letters, so 'É' and 'é' still differ, unlike SQL Server's
            // default case-insensitive collation.
            string extra = StringTypes.Contains(BaseType(type)) ? " COLLATE NOCASE" : "";
            string constraints = rest.Count > 0 ? Translate(rest, new()).Item1 : "";
            constraints = constraints.Replace("strftime('%Y-%m-%d %H:%M:%f','now','localtime')", "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))");
            defs.Add($"\"{def[0].Text}\" {type}{extra} " + constraints);
        }
        Server.ForgetColumns(Database);
        return $"CREATE TABLE \"{name}\" (" + string.Join(", ", defs) + ")";
    }

    // ---------------------------------------------------------------- values
    public static object Param(object v) => v switch
    {
        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
        bool b => b ? 1L : 0L,
        decimal m => (double)m,
        float f => (double)f,
        int n => (long)n,
        short n => (long)n,
        byte n => (long)n,
        _ => v,
    };

    /// <summary>A value put into a variable of a T-SQL type.</summary>
    public static object Coerce(object v, string type)
    {
        v = Param(v);
        if (v == null) return null;
        switch (BaseType(type))
        {
            case "bigint": case "int": case "smallint": case "tinyint":
                // There is no range check: 300 in a tinyint or 3000000000 in an int is kept as it
                // is, where SQL Server raises an arithmetic overflow error.
                return v is string s ? long.Parse(s.Trim(), CultureInfo.InvariantCulture) : Convert.ToInt64(v, CultureInfo.InvariantCulture);
            case "bit":
                // Any string other than '1' or 'true' gives 0, so '2' becomes 0 where SQL Server
                // gives 1, and 'abc' becomes 0 where SQL Server fails to convert it.
                return v is string b ? (b == "1" || b.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1L : 0L) : (Convert.ToDouble(v) != 0 ? 1L : 0L);
            case "real": case "float": case "decimal": case "numeric": case "money": case "smallmoney":
                // Decimal, numeric and money values are held as doubles without a fixed scale, so
                // 0.1 + 0.2 gives 0.30000000000000004 instead of SQL Server's exact 0.3.
                return Convert.ToDouble(v, CultureInfo.InvariantCulture);
            case "datetime": case "smalldatetime":
                // A value that is not a string, such as a number, passes through unchanged, where
                // SQL Server reads an int as a count of days from 1900-01-01.
                return v is string ds ? DateTime.Parse(ds, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) : v;
            case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname":
                {
                    string str = Convert.ToString(v, CultureInfo.InvariantCulture);
                    int p = type.IndexOf('(');
                    // A type written without a length, as in DECLARE @s varchar, keeps the whole
                    // text here, where SQL Server takes it as length 1. char(n) values are also
                    // not padded with spaces to n characters, as SQL Server pads them.
                    if (p > 0 && int.TryParse(type.Substring(p + 1).TrimEnd(')'), out int n) && str.Length > n) str = str.Substring(0, n);
                    return str;
                }
            default: return v;
        }
    }
}
