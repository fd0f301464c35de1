// Stand-in for SQL Server (TDS over SQLite in memory) for the two VB libraries' tests and examples.
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

static class Program
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    static readonly SqliteConnection Db = new("Data Source=:memory:");
    static readonly HashSet<string> Schemas = new(StringComparer.OrdinalIgnoreCase) { "dbo" };
    static readonly Dictionary<string, Proc> Procs = new(StringComparer.OrdinalIgnoreCase);
    static readonly HashSet<string> StartKw = new() { "INSERT", "UPDATE", "DELETE", "DECLARE", "IF", "ELSE", "BEGIN", "CREATE", "ALTER", "RETURN", "USE" };
    static string LastSql;

    static int Main(string[] args)
    {
        Db.Open();
        foreach (var f in args.Skip(1))
            foreach (var b in Regex.Split(File.ReadAllText(f), @"^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                try { RunBatch(b, new Ctx()); }
                catch (Exception e) { Console.Error.WriteLine($"{f}: {e.Message}\n{LastSql}"); return 1; }
        var l = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        l.Start();
        Console.WriteLine($"Listening on 127.0.0.1:{((IPEndPoint)l.LocalEndpoint).Port}");
        Console.Out.Flush();
        while (true) { var c = l.AcceptTcpClient(); new Thread(() => Serve(c)) { IsBackground = true }.Start(); }
    }

    // ---- TDS ----
    static void Serve(TcpClient c)
    {
        try
        {
            using var s = c.GetStream();
            while (true)
            {
                var (t, d) = Read(s);
                var w = new Tds();
                // One lock serializes every request from every connection on the one shared
                // in-memory SQLite database, unlike SQL Server, which runs sessions side by side.
                lock (Db)
                    if (t == 0x12) w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 11, 0, 0, 0, 0, 0, 2, 0, 0 });
                    else if (t == 0x10) Login(w, d);
                    else if (t == 1) Batch(w, Encoding.Unicode.GetString(d, BitConverter.ToInt32(d), d.Length - BitConverter.ToInt32(d)));
                    else if (t == 3) Rpc(w, d);
                    else w.Done(0xFD, t == 6 ? 0x20 : 0, 0, 0);
                Send(s, ((MemoryStream)w.BaseStream).ToArray());
            }
        }
        catch { }
        finally { c.Close(); }
    }

    static (int, byte[]) Read(Stream s)
    {
        var ms = new MemoryStream();
        var h = new byte[8];
        do
        {
            s.ReadExactly(h);
            var b = new byte[(h[2] << 8 | h[3]) - 8];
            s.ReadExactly(b);
            ms.Write(b);
        } while ((h[1] & 1) == 0);
        return (h[0], ms.ToArray());
    }

    static void Send(Stream s, byte[] d)
    {
        int i = 0, id = 1;
        do
        {
            int n = Math.Min(4088, d.Length - i);
            s.Write(new byte[] { 4, (byte)(i + n >= d.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, (byte)id++, 0 });
            s.Write(d, i, n);
            i += n;
        } while (i < d.Length);
    }

    static void Login(Tds w, byte[] d)
    {
        // Neither the user name nor the password is read or checked, and the database named at
        // login is only echoed back; every database name reaches the same SQLite store.
        var db = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), 2 * BitConverter.ToUInt16(d, 70));
        w.Tok(0xE3, () => { w.Write((byte)1); w.BVar(db); w.BVar("master"); });
        w.Tok(0xE3, () => { w.Write((byte)7); w.Write((byte)5); w.Write(Tds.Coll); w.Write((byte)0); });
        w.Tok(0xAD, () => { w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); w.BVar("SqlServerStandIn"); w.Write(new byte[] { 11, 0, 0, 0 }); });
        w.Done(0xFD, 0, 0, 0);
    }

    static void Batch(Tds w, string sql)
    {
        try { RunBatch(sql, new Ctx { W = w }); w.Done(0xFD, 0, 0, 0); }
        catch (Exception e) { w.Error(e.Message); w.Done(0xFD, 2, 0, 0); }
    }

    static void Rpc(Tds w, byte[] d)
    {
        var r = new Rd { D = d, P = BitConverter.ToInt32(d) };
        int nl = r.U2();
        // Only the special procedure id 10, sp_executesql, is recognised; any other id becomes
        // "?", which then fails as an unknown procedure, whereas SQL Server also serves its other
        // special ids.
        var name = nl == 0xFFFF ? (r.U2() == 10 ? "sp_executesql" : "?") : r.S(nl);
        r.U2();
        var ps = new List<Prm>();
        while (r.P < d.Length && d[r.P] < 0x80) ps.Add(r.Param());
        var c = new Ctx { W = w, Done = 0xFF };
        try
        {
            if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                foreach (var p in ps.Skip(2)) c.V[p.Name.ToLowerInvariant()] = p.V;
                RunBatch((string)ps[0].V, c);
            }
            else Call(name, ps, c);
            // The return status sent is always 0, because RETURN only stops execution and its
            // value is dropped, unlike SQL Server, which reports the procedure's return value.
            w.Write((byte)0x79); w.Write(0);
            for (int i = 0; i < ps.Count; i++)
                if ((ps[i].St & 1) != 0)
                {
                    var p = ps[i];
                    w.Write((byte)0xAC); w.Write((ushort)i); w.BVar(p.Name); w.Write((byte)1); w.Write(0); w.Write((ushort)1);
                    w.Type(p.T); w.Val(p.T, c.V.GetValueOrDefault(p.Name.ToLowerInvariant(), DBNull.Value));
                }
            w.Done(0xFE, 0, 0, 0);
        }
        catch (Exception e) { w.Error(e.Message); w.Done(0xFE, 2, 0, 0); }
    }

    static void Call(string name, List<Prm> ps, Ctx c)
    {
        if (!Procs.TryGetValue(Name(name), out var pr)) throw new Exception($"Could not find stored procedure '{name}'.");
        foreach (var a in ps)
            if (!pr.P.Any(x => x.N.Equals(a.Name, StringComparison.OrdinalIgnoreCase)))
                throw new Exception($"{a.Name} is not a parameter for procedure {pr.Name}.");
        foreach (var (n, def) in pr.P)
        {
            var a = ps.Find(x => x.Name.Equals(n, StringComparison.OrdinalIgnoreCase) && (x.St & 2) == 0);
            c.V[n.ToLowerInvariant()] = a != null ? a.V : def != null ? Scalar("SELECT " + def, c)
                : throw new Exception($"Procedure or function '{pr.Name}' expects parameter '{n}', which was not supplied.");
        }
        var p = new Parser(pr.Body);
        while (p.More && !c.Ret) Exec(p.Next(), c);
    }

    // ---- T-SQL ----
    static string Mask(string s) => Regex.Replace(s, "'(?:[^']|'')*'", m => "'" + new string(' ', m.Length - 2) + "'");

    /// <summary>
    /// Database and schema prefixes are dropped, so procedures of the same name in different
    /// schemas share one entry here, unlike in SQL Server.
    /// </summary>
    static string Name(string n) => Regex.Replace(n, @"[\[\]]", "").Split('.')[^1];

    static List<string> SplitTop(string s)
    {
        var m = Mask(s);
        var r = new List<string>();
        int d = 0, a = 0;
        for (int i = 0; i < m.Length; i++)
            if (m[i] == '(') d++;
            else if (m[i] == ')') d--;
            else if (m[i] == ',' && d == 0) { r.Add(s[a..i]); a = i + 1; }
        r.Add(s[a..]);
        return r.Where(x => x.Trim() != "").ToList();
    }

    static void RunBatch(string sql, Ctx c)
    {
        sql = Regex.Replace(sql, @"('(?:[^']|'')*')|--[^\n]*|/\*.*?\*/", m => m.Groups[1].Success ? m.Value : " ", RegexOptions.Singleline);
        var pm = Regex.Match(Mask(sql), @"^\s*(?:CREATE|ALTER)(?:\s+OR\s+ALTER)?\s+PROC(?:EDURE)?\s+([^\s(]+)(.*?)\bAS\b", I);
        if (pm.Success)
        {
            var ps = sql.Substring(pm.Groups[2].Index, pm.Groups[2].Length).Trim();
            if (ps.StartsWith('(') && ps.EndsWith(')')) ps = ps[1..^1];
            var pr = new Proc { Name = Name(pm.Groups[1].Value), Body = sql[(pm.Index + pm.Length)..] };
            foreach (var x in SplitTop(ps))
            {
                var m = Regex.Match(x, @"^\s*(@\w+)\s+\w+(?:\s*\([^)]*\))?\s*(?:=\s*(.*?))?\s*(?:\bOUT(?:PUT)?\b)?\s*$", I);
                pr.P.Add((m.Groups[1].Value, m.Groups[2].Success ? m.Groups[2].Value : null));
            }
            Procs[pr.Name] = pr;
            return;
        }
        var p = new Parser(sql);
        while (p.More && !c.Ret) Exec(p.Next(), c);
    }

    static void Exec(Node n, Ctx c)
    {
        if (c.Ret) return;
        if (n.L != null) foreach (var x in n.L) Exec(x, c);
        else if (n.A != null)
        {
            if (Convert.ToInt64(Scalar($"SELECT CASE WHEN {n.Text} THEN 1 ELSE 0 END", c)) != 0) Exec(n.A, c);
            else if (n.B != null) Exec(n.B, c);
        }
        else Simple(n.Text, c);
    }

    static void Simple(string s, Ctx c)
    {
        var k = Regex.Match(s, @"^\s*(\w+)\s*(\S*)");
        var k1 = k.Groups[1].Value.ToUpperInvariant();
        var k2 = k.Groups[2].Value.ToUpperInvariant();
        if (k1 == "SET")
        {
            var m = Regex.Match(s, @"^\s*SET\s+(@\w+)\s*=(.*)$", I);
            // Only assignments to variables are handled; option settings such as SET NOCOUNT ON
            // match nothing and are ignored, so row counts are still sent.
            if (m.Success) c.V[m.Groups[1].Value.ToLowerInvariant()] = Scalar("SELECT " + m.Groups[2].Value, c);
        }
        else if (k1 == "DECLARE")
            foreach (var x in SplitTop(s.Substring(k.Groups[1].Index + 7)))
            {
                var m = Regex.Match(x, @"^\s*(@\w+)[^=]*(?:=(.*))?$", I);
                c.V[m.Groups[1].Value.ToLowerInvariant()] = m.Groups[2].Success ? Scalar("SELECT " + m.Groups[2].Value, c) : DBNull.Value;
            }
        else if (k1 == "RETURN") c.Ret = true;
        else if (k1 == "USE") { }
        else if (k1 == "CREATE" && k2 == "SCHEMA") Schemas.Add(Regex.Match(s, @"SCHEMA\s+\[?(\w+)", I).Groups[1].Value);
        else if (k1 == "CREATE" && k2 == "TABLE") Run(Table(s), c);
        else Run(Regex.Replace(s, @"\b(NON)?CLUSTERED\b", "", I), c);
    }

    static string Table(string s)
    {
        var m = Mask(s);
        int o = m.IndexOf('('), e = o, d = 0;
        do { d += m[e] == '(' ? 1 : m[e] == ')' ? -1 : 0; e++; } while (d > 0);
        var items = SplitTop(s[(o + 1)..(e - 1)]);
        bool id = items.Any(x => Regex.IsMatch(Mask(x), @"\bIDENTITY\b", I));
        var r = new List<string>();
        foreach (var it in items)
        {
            var x = Regex.Replace(it, @"\b(NON)?CLUSTERED\b", "", I);
            if (Regex.IsMatch(x, @"^\s*(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", I))
            {
                // A table-level PRIMARY KEY is dropped when some column is IDENTITY, since that
                // column already becomes SQLite's single primary key.
                if (!id || !Regex.IsMatch(x, @"PRIMARY\s+KEY", I)) r.Add(x);
                continue;
            }
            var cm = Regex.Match(x, @"^\s*(\S+)\s+(\w+(?:\s*\([^)]*\))?)(.*)$", I);
            var t = Regex.Replace(cm.Groups[2].Value, @"\(\s*max\s*\)", "", I).ToLowerInvariant();
            var rest = Regex.Replace(cm.Groups[3].Value, @"\bDEFAULT\s+(?!\()(\S+)", "DEFAULT ($1)", I);
            // An IDENTITY column becomes an autoincrementing integer key, ignoring any seed and
            // increment; text columns get NOCASE so comparisons ignore case, as under SQL Server's
            // usual case-insensitive default collation.
            r.Add(Regex.IsMatch(Mask(rest), @"\bIDENTITY\b", I) ? cm.Groups[1].Value + " integer PRIMARY KEY AUTOINCREMENT"
                : cm.Groups[1].Value + " " + t + (Regex.IsMatch(t, "char|text", I) ? " COLLATE NOCASE" : "") + rest);
        }
        return s[..o] + "(" + string.Join(",", r) + ")";
    }

    static readonly (string, string)[] Rules =
    {
        (@"\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"),
        (@"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "last_insert_rowid()"),
        (@"@@ROWCOUNT\b", "changes()"),
        (@"\bISNULL\s*\(", "IFNULL("),
        (@"\bLEN\s*\(", "LENGTH("),
    };

    static string Rw(string s)
    {
        var m = Regex.Match(Mask(s), @"\bTOP\s*\(?\s*(\d+|@\w+)\s*\)?", I);
        if (m.Success) s = s.Remove(m.Index, m.Length).TrimEnd() + " LIMIT " + m.Groups[1].Value;
        var sch = string.Join("|", Schemas.Select(Regex.Escape));
        return Regex.Replace(s, "('(?:[^']|'')*')|[^']+", x =>
        {
            if (x.Groups[1].Success) return x.Value;
            var v = x.Index + x.Length < s.Length ? Regex.Replace(x.Value, @"(?<![\w@#$])N$", "") : x.Value;
            v = Regex.Replace(v, $@"(?<![\w.\]])\[?\b(?:{sch})\b\]?\s*\.\s*(?=[\[\w""])", "", I);
            foreach (var (a, b) in Rules) v = Regex.Replace(v, a, b, I);
            return Regex.Replace(v, @"(?<!@)@\w+", y => y.Value.ToLowerInvariant());
        });
    }

    static SqliteCommand Cmd(string sql, Ctx c)
    {
        var cmd = Db.CreateCommand();
        cmd.CommandText = LastSql = Rw(sql);
        foreach (Match m in Regex.Matches(Mask(cmd.CommandText), @"(?<!@)@\w+"))
            if (!cmd.Parameters.Contains(m.Value))
                cmd.Parameters.AddWithValue(m.Value, c.V.TryGetValue(m.Value, out var v) ? v
                    : throw new Exception($"Must declare the scalar variable \"{m.Value}\"."));
        return cmd;
    }

    static object Scalar(string sql, Ctx c)
    {
        using var cmd = Cmd(sql, c);
        return cmd.ExecuteScalar() ?? DBNull.Value;
    }

    static void Run(string sql, Ctx c)
    {
        using var cmd = Cmd(sql, c);
        using var r = cmd.ExecuteReader();
        int n = r.FieldCount;
        if (n == 0) { c.W.Done(c.Done, r.RecordsAffected < 0 ? 1 : 0x11, 0, Math.Max(0, r.RecordsAffected)); return; }
        var dt = new string[n];
        for (int i = 0; i < n; i++) try { dt[i] = r.GetDataTypeName(i); } catch { }
        var rows = new List<object[]>();
        while (r.Read()) { var a = new object[n]; r.GetValues(a); rows.Add(a); }
        var t = new char[n];
        for (int i = 0; i < n; i++)
        {
            var d = dt[i] is null or "INTEGER" or "REAL" or "TEXT" or "BLOB" ? "" : dt[i].ToLowerInvariant();
            var v = rows.Select(x => x[i]).Where(x => x is not DBNull).ToList();
            // Column types are guessed from SQLite's declared type or, failing that, from the
            // values; decimal, numeric and money columns come back as 8-byte floats rather than
            // exact decimals.
            t[i] = d.Contains("bigint") ? 'l' : d.Contains("int") ? 'i' : d == "bit" ? 'b' : d.Contains("date") || d.Contains("time") ? 'd'
                : Regex.IsMatch(d, "money|dec|num|float|real") ? 'f' : Regex.IsMatch(d, "char|text") ? 's'
                : v.Count > 0 && v.All(x => x is string y && Regex.IsMatch(y, @"^\d{4}-\d\d-\d\d( \d\d:\d\d(:\d\d(\.\d+)?)?)?$")) ? 'd'
                : v.Count == 0 || v[0] is string ? 's' : v[0] is double ? 'f' : v.All(x => x is long y && y == (int)y) ? 'i' : 'l';
        }
        var w = c.W;
        w.Write((byte)0x81); w.Write((ushort)n);
        for (int i = 0; i < n; i++) { w.Write(0); w.Write((ushort)1); w.Type(t[i]); w.BVar(r.GetName(i)); }
        foreach (var row in rows) { w.Write((byte)0xD1); for (int i = 0; i < n; i++) w.Val(t[i], row[i]); }
        w.Done(c.Done, 0x11, 0xC1, rows.Count);
    }

    class Proc { public string Name, Body; public List<(string N, string Def)> P = new(); }
    class Ctx { public Dictionary<string, object> V = new(); public Tds W = new(); public byte Done = 0xFD; public bool Ret; }
    class Prm { public string Name; public byte St; public char T; public object V; }
    class Node { public string Text; public Node A, B; public List<Node> L; }

    class Parser
    {
        readonly string s;
        readonly List<(int A, int B, string U)> t = new();
        int p;

        public Parser(string src)
        {
            s = src;
            foreach (Match m in Regex.Matches(Mask(src), @"@*[\w#$]+|\S")) t.Add((m.Index, m.Index + m.Length, m.Value.ToUpperInvariant()));
        }

        public bool More { get { while (p < t.Count && t[p].U == ";") p++; return p < t.Count; } }

        public Node Next()
        {
            var u = t[p].U;
            if (u == "BEGIN")
            {
                p++;
                var l = new List<Node>();
                while (More && t[p].U != "END") l.Add(Next());
                p++;
                return new Node { L = l };
            }
            int a = u == "IF" ? ++p : p;
            End(u == "IF" ? null : u);
            var n = new Node { Text = p > a ? s[t[a].A..t[p - 1].B] : "" };
            if (u != "IF") return n;
            n.A = Next();
            if (More && t[p].U == "ELSE") { p++; n.B = Next(); }
            return n;
        }

        void End(string k)
        {
            int d = 0, cs = 0, i = p;
            bool set = false, sel = false;
            for (; i < t.Count; i++)
            {
                var u = t[i].U;
                if (u == "(") d++;
                else if (u == ")") d--;
                if (d > 0 || u == ")" || (i == p && k != null)) continue;
                if (u == ";") break;
                if (u == "CASE") cs++;
                else if (u == "END") { if (cs-- == 0) break; }
                else if (cs > 0) continue;
                else if (u == "VALUES") sel = true;
                else if (u == "SET") { if (k != "UPDATE" || set) break; set = true; }
                else if (u == "SELECT") { if (k == "INSERT" && !sel) sel = true; else if (!Regex.IsMatch(t[i - 1].U, "^(UNION|ALL|EXCEPT|INTERSECT)$")) break; }
                else if (StartKw.Contains(u)) break;
            }
            p = i;
        }
    }

    class Rd
    {
        public byte[] D;
        public int P;
        public byte B() => D[P++];
        public int U2() { P += 2; return BitConverter.ToUInt16(D, P - 2); }
        public byte[] Bs(int n) { P += n; return D[(P - n)..P]; }
        public string S(int n) => Encoding.Unicode.GetString(Bs(2 * n));

        public Prm Param()
        {
            var r = new Prm { Name = S(B()), St = B() };
            int ty = B();
            object v = DBNull.Value;
            if (ty is 0x26 or 0x68 or 0x6D or 0x6E or 0x6F)
            {
                int ml = B(), l = B();
                r.T = ty == 0x26 ? (ml == 8 ? 'l' : 'i') : ty == 0x68 ? 'b' : ty == 0x6F ? 'd' : 'f';
                var x = Bs(l);
                if (l > 0)
                    v = ty switch
                    {
                        0x26 => l == 1 ? x[0] : l == 2 ? BitConverter.ToInt16(x) : l == 4 ? BitConverter.ToInt32(x) : BitConverter.ToInt64(x),
                        0x68 => (long)x[0],
                        0x6D => l == 4 ? BitConverter.ToSingle(x) : BitConverter.ToDouble(x),
                        0x6E => (l == 4 ? BitConverter.ToInt32(x) : (long)BitConverter.ToInt32(x) << 32 | BitConverter.ToUInt32(x, 4)) / 10000.0,
                        _ => (l == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(x)).AddMinutes(BitConverter.ToUInt16(x, 2))
                            : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(x)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(x, 4) / 0.3))).ToString("yyyy-MM-dd HH:mm:ss.fff")
                    };
            }
            else if (ty is 0x6A or 0x6C)
            {
                B(); B();
                int sc = B(), l = B();
                r.T = 'f';
                if (l > 0)
                {
                    int sg = B();
                    var x = new byte[16];
                    Bs(l - 1).CopyTo(x, 0);
                    // Decimal and numeric parameters, like money ones above, are turned into
                    // doubles, so exact decimal digits can be lost.
                    v = (double)new decimal(BitConverter.ToInt32(x), BitConverter.ToInt32(x, 4), BitConverter.ToInt32(x, 8), sg == 0, (byte)sc);
                }
            }
            else if (ty is 0xE7 or 0xEF or 0xA7 or 0xAF or 0xA5 or 0xAD)
            {
                int ml = U2();
                if (ty is not (0xA5 or 0xAD)) P += 5;
                r.T = 's';
                byte[] x = null;
                if (ml == 0xFFFF)
                {
                    P += 8;
                    if (BitConverter.ToInt64(D, P - 8) != -1)
                    {
                        var ms = new MemoryStream();
                        for (int l; (l = BitConverter.ToInt32(Bs(4))) > 0;) ms.Write(Bs(l));
                        x = ms.ToArray();
                    }
                }
                else { int l = U2(); if (l != 0xFFFF) x = Bs(l); }
                if (x != null) v = ty is 0xE7 or 0xEF ? Encoding.Unicode.GetString(x) : ty is 0xA5 or 0xAD ? x : Encoding.Latin1.GetString(x);
            }
            else throw new Exception($"Parameter {r.Name}: TDS type 0x{ty:X2} is not supported.");
            r.V = v is byte or short or int ? Convert.ToInt64(v) : v is float ? Convert.ToDouble(v) : v;
            return r;
        }
    }

    class Tds : BinaryWriter
    {
        public static readonly byte[] Coll = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        public Tds() : base(new MemoryStream()) { }
        public void BVar(string s) { Write((byte)s.Length); Write(Encoding.Unicode.GetBytes(s)); }

        public void Tok(byte t, Action a)
        {
            Write(t);
            var at = BaseStream.Position;
            Write((ushort)0);
            a();
            var end = BaseStream.Position;
            BaseStream.Position = at;
            Write((ushort)(end - at - 2));
            BaseStream.Position = end;
        }

        public void Done(byte tok, int st, int cmd, long n) { Write(tok); Write((ushort)st); Write((ushort)cmd); Write(n); }

        public void Error(string m) => Tok(0xAA, () =>
        {
            // Every error goes out with the same number 50000 and the same state and class bytes,
            // whatever failed, unlike the specific error numbers SQL Server gives.
            Write(50000); Write((byte)1); Write((byte)16);
            Write((ushort)m.Length); Write(Encoding.Unicode.GetBytes(m));
            BVar(""); BVar(""); Write(1);
        });

        public void Type(char t)
        {
            if (t == 's') { Write((byte)0xE7); Write((ushort)0xFFFF); Write(Coll); }
            else Write(t switch { 'i' => new byte[] { 0x26, 4 }, 'l' => new byte[] { 0x26, 8 }, 'b' => new byte[] { 0x68, 1 }, 'f' => new byte[] { 0x6D, 8 }, _ => new byte[] { 0x6F, 8 } });
        }

        public void Val(char t, object v)
        {
            if (v is DBNull) { if (t == 's') Write(-1L); else Write((byte)0); return; }
            if (t == 's')
            {
                var b = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                Write((long)b.Length);
                if (b.Length > 0) { Write(b.Length); Write(b); }
                Write(0);
            }
            else if (t == 'i') { Write((byte)4); Write(Convert.ToInt32(v)); }
            else if (t == 'l') { Write((byte)8); Write(Convert.ToInt64(v)); }
            else if (t == 'b') { Write((byte)1); Write((byte)(Convert.ToInt64(v) != 0 ? 1 : 0)); }
            else if (t == 'f') { Write((byte)8); Write(Convert.ToDouble(v, CultureInfo.InvariantCulture)); }
            else
            {
                var d = v is string s ? DateTime.Parse(s, CultureInfo.InvariantCulture) : Convert.ToDateTime(v);
                int days = (d.Date - new DateTime(1900, 1, 1)).Days;
                var tk = (uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3);
                Write((byte)8); Write(days); Write(tk);
            }
        }
    }
}
