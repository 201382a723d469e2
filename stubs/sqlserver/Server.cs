// Stand-in for Microsoft SQL Server (see Program.cs): databases, logins, stored procedures and the
// system procedures that the installer runs (sp_attach_db, sp_addlogin, sp_changedbowner, sp_password).
//
// Files: every database is one SQLite file. master is <data>/master.db; it lists the attached databases
// (__dbs) and the SQL logins (__logins). A database that master does not list is <data>/<name>.db.
// A Windows path such as c:\sql\bravania18_data.mdf stands for <data>/c/sql/bravania18_data.mdf: the
// drive letter becomes a folder and backslashes become slashes.
using System.Collections.Concurrent;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>
/// Keeps each database as a SQLite file and uses master.db as the catalogue of attached databases
/// and SQL logins, parsing a stored procedure's text on first use and caching it per database path.
/// Unlike SQL Server, it has no data or log files of its own format, and SystemProc handles only
/// four system procedures, returning false for any other name.
/// </summary>
public sealed class Server
{
    public readonly string DataDir;
    readonly ConcurrentDictionary<string, Proc> procs = new(StringComparer.OrdinalIgnoreCase);
    readonly ConcurrentDictionary<string, HashSet<string>> stringColumns = new(StringComparer.OrdinalIgnoreCase);
    public static readonly HashSet<string> SystemProcNames = new(StringComparer.OrdinalIgnoreCase) { "sp_attach_db", "sp_addlogin", "sp_changedbowner", "sp_password" };

    static readonly bool trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";

    /// <summary>With SQLSERVER_TRACE=1, every statement handed to SQLite is written to standard error.</summary>
    public static void Log(string sql) { if (trace) Console.Error.WriteLine(sql); }

    public Server(string dataDir)
    {
        DataDir = Path.GetFullPath(dataDir);
        Directory.CreateDirectory(DataDir);
        using var m = OpenFile(Path.Combine(DataDir, "master.db"));
        Run(m, "CREATE TABLE IF NOT EXISTS __dbs (name TEXT PRIMARY KEY COLLATE NOCASE, path TEXT, owner TEXT)");
        // Login passwords are stored and compared as the plain text given, whereas SQL Server
        // keeps only a hash of them.
        Run(m, "CREATE TABLE IF NOT EXISTS __logins (name TEXT PRIMARY KEY COLLATE NOCASE, password TEXT, defdb TEXT)");
    }

    public static SqliteConnection OpenFile(string path)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, DefaultTimeout = 30, Pooling = false }.ToString());
        c.Open();
        Run(c, "PRAGMA busy_timeout = 30000");
        // Unlike SQL Server's DATEDIFF, which counts the boundaries crossed for every part and
        // rejects unknown parts, this one counts hours and seconds as whole elapsed units: 10:59
        // to 11:01 gives 0 hours here but 1 in SQL Server. Any part not listed, such as week or
        // quarter, falls back to seconds.
        c.CreateFunction("datediff", (string part, string from, string to) => from == null || to == null ? (long?)null : DateDiff(part, DateTime.Parse(from), DateTime.Parse(to)));
        Run(c, "CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, def TEXT)");
        return c;
    }

    /// <summary>DATEDIFF: the number of part boundaries crossed between two dates.</summary>
    static long DateDiff(string part, DateTime a, DateTime b) => part switch
    {
        "year" or "yy" or "yyyy" => b.Year - a.Year,
        "month" or "mm" or "m" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "day" or "dd" or "d" => (long)(b.Date - a.Date).TotalDays,
        "hour" or "hh" => (long)Math.Floor((b - a).TotalHours),
        "minute" or "mi" or "n" => (long)(new DateTime(b.Ticks - b.Ticks % TimeSpan.TicksPerMinute) - new DateTime(a.Ticks - a.Ticks % TimeSpan.TicksPerMinute)).TotalMinutes,
        _ => (long)(b - a).TotalSeconds,
    };

    static void Run(SqliteConnection c, string sql, params (string, object)[] ps)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        cmd.ExecuteNonQuery();
    }

    static object Scalar(SqliteConnection c, string sql, params (string, object)[] ps)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        return cmd.ExecuteScalar();
    }

    SqliteConnection Master() => OpenFile(Path.Combine(DataDir, "master.db"));

    /// <summary>A Windows path or a relative one, inside the data folder.</summary>
    public string MapPath(string path)
    {
        path = path.Replace('\\', '/');
        if (path.Length > 1 && path[1] == ':') path = char.ToLowerInvariant(path[0]) + path.Substring(2);
        return Path.Combine(DataDir, path.TrimStart('/'));
    }

    public string DatabasePath(string name)
    {
        if (name.Equals("master", StringComparison.OrdinalIgnoreCase)) return Path.Combine(DataDir, "master.db");
        using var m = Master();
        return Scalar(m, "SELECT path FROM __dbs WHERE name = @n", ("@n", name)) as string ?? Path.Combine(DataDir, name + ".db");
    }

    public void CreateDatabase(string name)
    {
        string path = DatabasePath(name);
        if (File.Exists(path)) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        using var c = OpenFile(path);
        Run(c, "PRAGMA journal_mode = WAL");
    }

    public void DropDatabase(string name)
    {
        string path = DatabasePath(name);
        if (!File.Exists(path)) throw new SqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
        SqliteConnection.ClearAllPools();
        File.Delete(path);
        using var m = Master();
        Run(m, "DELETE FROM __dbs WHERE name = @n", ("@n", name));
    }

    /// <summary>Checks a SQL log-in; integrated log-ins are accepted by the caller.</summary>
    public string CheckLogin(string user, string password, string database)
    {
        using var m = Master();
        using var cmd = m.CreateCommand();
        cmd.CommandText = "SELECT password, defdb FROM __logins WHERE name = @n";
        cmd.Parameters.AddWithValue("@n", user);
        using var r = cmd.ExecuteReader();
        if (!r.Read() || (r.IsDBNull(0) ? "" : r.GetString(0)) != (password ?? ""))
            throw new SqlError(18456, $"Login failed for user '{user}'.", 14);
        return string.IsNullOrEmpty(database) ? (r.IsDBNull(1) ? "master" : r.GetString(1)) : database;
    }

    // ---------------------------------------------------------------- procedures
    public Proc FindProc(SqliteConnection conn, string db, string name)
    {
        string key = DatabasePath(db) + "|" + name;
        if (procs.TryGetValue(key, out var p)) return p;
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "SELECT def FROM main.__procs WHERE name = @n";
        cmd.Parameters.AddWithValue("@n", name);
        if (cmd.ExecuteScalar() is not string def) return null;
        p = Parser.ParseProc(def);
        procs[key] = p;
        return p;
    }

    public void StoreProc(SqliteConnection conn, string db, string name, string text)
    {
        if (Scalar(conn, "SELECT count(*) FROM main.__procs WHERE name = @n", ("@n", name)) is long n && n > 0)
            throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        Parser.ParseProc(text);
        Run(conn, "INSERT INTO main.__procs (name, def) VALUES (@n, @d)", ("@n", name), ("@d", text));
        procs.TryRemove(DatabasePath(db) + "|" + name, out _);
    }

    /// <summary>Names of the text columns of a database's tables: '+' next to one of them joins strings.</summary>
    public HashSet<string> StringColumns(SqliteConnection conn, string db)
    {
        return stringColumns.GetOrAdd(DatabasePath(db), _ =>
        {
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "SELECT p.name, p.type FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'";
            using var r = cmd.ExecuteReader();
            while (r.Read())
            {
                string type = r.GetString(1).ToLowerInvariant();
                if (type.Contains("char") || type.Contains("text")) set.Add(r.GetString(0));
            }
            return set;
        });
    }

    public void ForgetColumns(string db) => stringColumns.TryRemove(DatabasePath(db), out _);

    // ---------------------------------------------------------------- system procedures
    static string Arg(Dictionary<string, object> args, string name, int position)
    {
        if (args.TryGetValue(name, out var v)) return v as string ?? v?.ToString();
        return args.TryGetValue("#" + position, out v) ? v as string ?? v?.ToString() : null;
    }

    public bool SystemProc(Session s, string name, Dictionary<string, object> args, List<Output> outs)
    {
        if (!SystemProcNames.Contains(name)) return false;
        using var m = Master();
        switch (name.ToLowerInvariant())
        {
            case "sp_attach_db":
                {
                    string db = Arg(args, "@dbname", 0), file = MapPath(Arg(args, "@filename1", 1));
                    if (Scalar(m, "SELECT count(*) FROM __dbs WHERE name = @n", ("@n", db)) is long n && n > 0 || File.Exists(Path.Combine(DataDir, db + ".db")))
                        throw new SqlError(1801, $"Database '{db}' already exists. Choose a different database name.");
                    if (!File.Exists(file)) throw new SqlError(5120, $"Unable to open the physical file \"{Arg(args, "@filename1", 1)}\".");
                    Run(m, "INSERT INTO __dbs (name, path) VALUES (@n, @p)", ("@n", db), ("@p", file));
                    break;
                }
            case "sp_addlogin":
                {
                    string login = Arg(args, "@loginame", 0);
                    if (Scalar(m, "SELECT count(*) FROM __logins WHERE name = @n", ("@n", login)) is long n && n > 0)
                        throw new SqlError(15025, $"The server principal '{login}' already exists.");
                    Run(m, "INSERT INTO __logins (name, password, defdb) VALUES (@n, @p, @d)", ("@n", login), ("@p", Arg(args, "@passwd", 1) ?? ""), ("@d", Arg(args, "@defdb", 2) ?? "master"));
                    break;
                }
            case "sp_changedbowner":
                {
                    string login = Arg(args, "@loginame", 0);
                    if (Scalar(m, "SELECT count(*) FROM __logins WHERE name = @n", ("@n", login)) is long n && n == 0)
                        throw new SqlError(15007, $"'{login}' is not a valid login or you do not have permission.");
                    Run(m, "INSERT OR IGNORE INTO __dbs (name, path) VALUES (@n, @p)", ("@n", s.Database), ("@p", DatabasePath(s.Database)));
                    Run(m, "UPDATE __dbs SET owner = @o WHERE name = @n", ("@o", login), ("@n", s.Database));
                    break;
                }
            case "sp_password":
                {
                    string login = Arg(args, "@loginame", 2);
                    string old = Arg(args, "@old", 0);
                    using var cmd = m.CreateCommand();
                    cmd.CommandText = "UPDATE __logins SET password = @p WHERE name = @n" + (old == null ? "" : " AND password = @o");
                    cmd.Parameters.AddWithValue("@p", Arg(args, "@new", 1) ?? "");
                    cmd.Parameters.AddWithValue("@n", login ?? s.Login);
                    cmd.Parameters.AddWithValue("@o", (object)old ?? DBNull.Value);
                    if (cmd.ExecuteNonQuery() == 0) throw new SqlError(15151, $"Cannot alter the login '{login}', because it does not exist or you do not have permission.");
                    break;
                }
        }
        return true;
    }

    /// <summary>Runs a T-SQL script of GO-separated batches against a database (a name or a mapped file path).</summary>
    public int RunScript(string target, string scriptFile)
    {
        string db = target;
        if (target.Contains('/') || target.Contains('\\'))
        {
            string path = MapPath(target);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            if (File.Exists(path)) File.Delete(path);
            using (var c = OpenFile(path)) Run(c, "PRAGMA journal_mode = DELETE");
            db = "__script";
            using var m = Master();
            Run(m, "INSERT OR REPLACE INTO __dbs (name, path) VALUES (@n, @p)", ("@n", db), ("@p", path));
        }
        else if (!File.Exists(DatabasePath(db))) CreateDatabase(db);
        int failures = 0;
        using (var s = new Session(this, "sa", db))
        {
            // A batch ends only at a line holding GO alone. Unlike sqlcmd, this does not recognise
            // a repeat count such as GO 5, so that line stays inside the batch text.
            var batches = System.Text.RegularExpressions.Regex.Split(File.ReadAllText(scriptFile), @"^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            foreach (var b in batches.Where(b => b.Trim().Length > 0))
                foreach (var e in s.RunBatch(b).OfType<ErrorOut>())
                {
                    failures++;
                    Console.Error.WriteLine($"error {e.Error.Number}: {e.Error.Message}\n  in batch: {b.Trim().Split('\n')[0]}");
                }
        }
        if (db == "__script") { using var m = Master(); Run(m, "DELETE FROM __dbs WHERE name = '__script'"); }
        return failures;
    }
}
