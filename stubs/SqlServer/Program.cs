// Stands in for Microsoft SQL Server (which can't be had here): listens for TDS 7.4 on 127.0.0.1
// (port: --port=N or SQLSTANDIN_PORT, default 1433) for Mono's System.Data.SqlClient and LINQ to
// SQL, and runs what it receives on a local PostgreSQL through Npgsql (--pg="Host=...;Port=...;
// Username=..." or SQLSTANDIN_PG; the login's database name, lower-cased, is the PostgreSQL
// database). No encryption, any SQL login is accepted. SQL batches and sp_executesql are
// translated (Translator.cs); stored procedures are PostgreSQL functions.
//
// Convention for the databases' procedures (full text with an example: README-conventions.md):
//  * every object and column name is lower case (create them unquoted); T-SQL [Names] become "names".
//  * procedure dbo.X(@a int, @b int OUTPUT) -> FUNCTION x(a int, INOUT b int [, OUT return_value int]);
//    arguments are bound by name (without @) and cast to the declared types.
//  * one result set: RETURNS TABLE(...) / RETURNS SETOF t (no OUTPUT parameters then);
//    several result sets, or result sets plus OUTPUT parameters: OUT parameters of type refcursor
//    (sent in argument order) or RETURNS SETOF refcursor.
//  * OUT/INOUT columns are the OUTPUT parameters; an OUT column return_value is the RETURN value,
//    an OUT column rows_affected the row count ExecuteNonQuery returns (else -1, as with NOCOUNT).
//  * a function with no OUT arguments and a scalar result (a scalar UDF called as a procedure)
//    gives its value to the command's ReturnValue parameter.
//  * table-valued parameters: argument of type <tabletype>[] where <tabletype> is a composite type
//    with the table type's columns in order; XML parameters: xml or text arguments.
//  * bit -> boolean, tinyint -> the domain tinyint (compat.sql), money -> numeric(19,4),
//    datetime -> timestamp, uniqueidentifier -> uuid, varbinary/image -> bytea.
//  * RAISE EXCEPTION '...' in a function is SQL Server error 50000 (or the number given as HINT).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn
{
    static class Program
    {
        public static string PgConn = "Host=127.0.0.1;Port=5433;Username=postgres";
        public static bool Trace;

        static int Main(string[] args)
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            int port = int.TryParse(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), out var p) ? p : 1433;
            PgConn = Environment.GetEnvironmentVariable("SQLSTANDIN_PG") ?? PgConn;
            Trace = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") == "1";
            foreach (var a in args)
            {
                if (a.StartsWith("--port=")) port = int.Parse(a.Substring(7));
                else if (a.StartsWith("--pg=")) PgConn = a.Substring(5);
                else if (a == "--trace") Trace = true;
            }
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, PostgreSQL: {PgConn}");
            while (true)
            {
                var c = listener.AcceptTcpClient();
                new Thread(() => new Session(c).Run()) { IsBackground = true }.Start();
            }
        }

        public static void Log(string s) { if (Trace) Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + s); }
    }

    sealed class TsqlError : Exception
    {
        public int Number; public byte Class;
        public TsqlError(int number, string msg, byte cls = 16) : base(msg) { Number = number; Class = cls; }
    }
    sealed class ReturnSignal : Exception { }

    sealed class Var { public object Value; public string PgType; public TdsType Tds; public bool Output; public int Ordinal; public string Name; public string Table; }
    sealed class Ctx { public Dictionary<string, Var> Vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase); public bool InProc; public object Return; }
    sealed class ResultSet { public List<string> Names = new List<string>(), PgTypes = new List<string>(); public List<TdsType> Types = new List<TdsType>(); public List<object[]> Rows = new List<object[]>(); }
    sealed class FuncInfo
    {
        public string Name, RetType; public bool RetSet;
        public List<(string Name, char Mode, string Type)> Args = new List<(string, char, string)>();
        public bool HasCursor => RetType == "refcursor" || Args.Any(a => a.Mode != 'i' && a.Type == "refcursor");
        public bool HasOutCols => Args.Any(a => a.Mode == 'o' || a.Mode == 'b' || a.Mode == 't');
    }
    sealed class ProcResult { public Dictionary<string, object> Outputs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase); public object Return; public bool IsUdf; public TdsType ReturnType; }

    sealed class Session
    {
        readonly TcpClient client; readonly NetworkStream net; readonly TdsWriter w = new TdsWriter();
        readonly BlockingCollection<(byte Type, byte Status, byte[] Data)> inbox = new BlockingCollection<(byte, byte, byte[])>();
        NpgsqlConnection pg; NpgsqlTransaction tx; long txCounter; byte[] txId = new byte[8];
        volatile NpgsqlCommand current;
        string db = "master"; long lastRowCount;
        HashSet<string> tinyints = new HashSet<string>();
        readonly Dictionary<string, FuncInfo> funcs = new Dictionary<string, FuncInfo>(StringComparer.OrdinalIgnoreCase);
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public Session(TcpClient c) { client = c; net = c.GetStream(); }

        public void Run()
        {
            try
            {
                new Thread(ReadLoop) { IsBackground = true }.Start();
                foreach (var m in inbox.GetConsumingEnumerable()) Handle(m.Type, m.Status, m.Data);
            }
            catch (Exception e) { Program.Log("session ended: " + e.Message); }
            finally { try { tx?.Rollback(); } catch { } pg?.Dispose(); client.Close(); }
        }

        void ReadLoop()
        {
            try
            {
                while (true)
                {
                    var ms = new MemoryStream(); byte type, status;
                    do
                    {
                        var h = ReadExact(8); type = h[0]; status = h[1];
                        ms.Write(ReadExact(((h[2] << 8) | h[3]) - 8));
                    } while ((status & 1) == 0);
                    if (type == 6) try { current?.Cancel(); } catch { }
                    inbox.Add((type, status, ms.ToArray()));
                }
            }
            catch { inbox.CompleteAdding(); }
        }

        byte[] ReadExact(int n)
        {
            var b = new byte[n]; int got = 0;
            while (got < n) { int r = net.Read(b, got, n - got); if (r <= 0) throw new EndOfStreamException(); got += r; }
            return b;
        }

        void Handle(byte type, byte status, byte[] data)
        {
            if ((status & 0x18) != 0 && tx != null) { try { tx.Rollback(); } catch { } tx = null; }
            switch (type)
            {
                case 18: PreLogin(); break;
                case 16: Login(data); break;
                case 1:
                    {
                        int hl = BitConverter.ToInt32(data, 0);
                        bool ok = RunBatch(Encoding.Unicode.GetString(data, hl, data.Length - hl), new Ctx());
                        w.Done(ok ? 0 : TdsWriter.DoneError);
                        w.Send(net);
                        break;
                    }
                case 3: Rpc(data); break;
                case 14: TransactionManager(data); break;
                case 6: w.Done(TdsWriter.DoneAttn); w.Send(net); break;
                default: Program.Log("ignored packet type " + type); break;
            }
        }

        // ------------------------------------------------------------ pre-login and login
        void PreLogin()
        {
            // VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS; then the terminator
            byte[][] opts = { new byte[] { 11, 0, 0x08, 0x34, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            int off = opts.Length * 5 + 1;
            for (int i = 0; i < opts.Length; i++)
            {
                w.U8((byte)i); w.U8((byte)(off >> 8)); w.U8((byte)off); w.U8((byte)(opts[i].Length >> 8)); w.U8((byte)opts[i].Length);
                off += opts[i].Length;
            }
            w.U8(0xFF);
            foreach (var o in opts) w.Bytes(o);
            w.Send(net);
        }

        void Login(byte[] d)
        {
            string Field(int at) { int o = BitConverter.ToUInt16(d, at), n = BitConverter.ToUInt16(d, at + 2); return Encoding.Unicode.GetString(d, o, n * 2); }
            string requested = Field(68);
            if (requested.Length > 0) db = requested;
            try
            {
                var name = db.Equals("master", StringComparison.OrdinalIgnoreCase) ? "postgres" : db.ToLowerInvariant();
                pg = new NpgsqlConnection(Program.PgConn + ";Database=" + name + ";Application Name=sqlstandin;Include Error Detail=true");
                pg.Open();
                LoadTinyints();
            }
            catch (Exception e)
            {
                Program.Log("login failed: " + e.Message);
                w.Error(4060, 11, $"Cannot open database \"{db}\" requested by the login. The login failed. ({e.Message})");
                w.Done(TdsWriter.DoneError); w.Send(net);
                return;
            }
            w.EnvChange(1, db, "master");
            w.EnvChangeBytes(7, TdsType.DefaultCollation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            w.EnvChange(4, "4096", "4096");
            w.LoginAck();
            w.Done(0);
            w.Send(net);
        }

        void LoadTinyints()
        {
            tinyints.Clear();
            using var cmd = new NpgsqlCommand(@"SELECT lower(a.attname) FROM pg_attribute a WHERE a.atttypid = to_regtype('tinyint') AND a.attnum > 0 AND NOT a.attisdropped
                UNION SELECT lower(u.n) FROM pg_proc p, unnest(p.proargnames, coalesce(p.proallargtypes, p.proargtypes::oid[])) u(n, t) WHERE u.t = to_regtype('tinyint')", pg);
            using var r = cmd.ExecuteReader();
            while (r.Read()) tinyints.Add(r.GetString(0));
        }

        // ------------------------------------------------------------ transactions
        void BeginTx(System.Data.IsolationLevel iso = System.Data.IsolationLevel.ReadCommitted)
        {
            if (tx != null) return;
            tx = pg.BeginTransaction(iso);
            txId = BitConverter.GetBytes(++txCounter);
            w.EnvChangeBytes(8, txId, new byte[0]);
        }
        void EndTx(bool commit)
        {
            if (tx == null) return;
            try { if (commit) tx.Commit(); else tx.Rollback(); } finally { tx = null; }
            w.EnvChangeBytes((byte)(commit ? 9 : 10), new byte[0], txId);
        }

        void TransactionManager(byte[] data)
        {
            var r = new TdsReader(data); r.Pos = r.I32();
            int req = r.U16();
            try
            {
                switch (req)
                {
                    case 5:
                        {
                            int iso = r.U8();
                            BeginTx(iso switch { 1 => System.Data.IsolationLevel.ReadUncommitted, 3 => System.Data.IsolationLevel.RepeatableRead, 4 => System.Data.IsolationLevel.Serializable, _ => System.Data.IsolationLevel.ReadCommitted });
                            break;
                        }
                    case 7: case 8:
                        {
                            string name = r.BVarChar(); int flags = r.More ? r.U8() : 0;
                            if (req == 8 && name.Length > 0 && tx != null) { tx.Rollback(name); break; }
                            EndTx(req == 7);
                            if ((flags & 1) != 0) BeginTx();
                            break;
                        }
                    case 9: tx?.Save(r.BVarChar()); break;
                    default: throw new TsqlError(8509, "Distributed transactions are not supported by the stand-in.");
                }
                w.Done(0);
            }
            catch (Exception e) { WriteError(e, ""); w.Done(TdsWriter.DoneError); }
            w.Send(net);
        }

        // ------------------------------------------------------------ RPC
        void Rpc(byte[] data)
        {
            var r = new TdsReader(data); r.Pos = r.I32();
            while (r.More)
            {
                int nl = r.U16(); string proc = null; int procId = 0;
                if (nl == 0xFFFF) procId = r.U16(); else proc = r.Ucs2(nl);
                r.U16();
                var args = new List<Var>();
                while (r.More && r.Peek() != 0xFF && r.Peek() != 0xFE && r.Peek() != 0x80)
                {
                    string name = r.BVarChar(); byte st = r.U8(); var t = r.TypeInfo();
                    args.Add(new Var { Name = name.TrimStart('@'), Value = r.Value(t), Tds = t, PgType = PgTypeOf(t), Output = (st & 1) != 0, Ordinal = args.Count });
                }
                if (r.More) r.Pos++;
                RpcOne(procId, proc, args);
            }
            w.Send(net);
        }

        void RpcOne(int procId, string proc, List<Var> args)
        {
            bool ok = true;
            if (procId == 10 || (proc != null && Unquote(proc).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)))
            {
                var ctx = new Ctx { InProc = true };
                foreach (var a in args.Skip(2)) ctx.Vars[a.Name] = a;
                ok = RunBatch(args.Count > 0 ? Convert.ToString(args[0].Value) : "", ctx);
                w.ReturnStatus(0);
                foreach (var a in args.Skip(2).Where(a => a.Output))
                    w.ReturnValue(a.Ordinal, "@" + a.Name, 1, ForReturn(a.Tds), a.Value);
            }
            else if (procId != 0)
            {
                WriteError(new TsqlError(2812, $"System procedure id {procId} is not supported by the stand-in."), "");
                ok = false;
            }
            else
            {
                ProcResult res = null;
                try { res = CallProc(proc, args, true); }
                catch (Exception e) { WriteError(e, proc); ok = false; }
                if (res != null && res.IsUdf) // a scalar function's NULL is a NULL of its type, as SQL Server returns it
                    w.ReturnValue(0, "", 2, res.Return != null ? TypeForValue(res.Return) : ForReturn(res.ReturnType), res.Return);
                else
                    w.ReturnStatus(res?.Return == null ? (ok ? 0 : -6) : Convert.ToInt32(res.Return, Inv));
                foreach (var a in args.Where(a => a.Output))
                {
                    object v = res != null && res.Outputs.TryGetValue(a.Name, out var o) ? o : a.Value;
                    w.ReturnValue(a.Ordinal, "@" + a.Name, 1, ForReturn(a.Tds), v);
                }
            }
            w.Done(ok ? 0 : TdsWriter.DoneError, 0, 0, 0xFE);
        }

        static string Unquote(string name)
        {
            var last = name.Split('.').Last().Trim();
            if (last.StartsWith("[") || last.StartsWith("\"")) last = last.Substring(1, last.Length - 2);
            return last;
        }

        FuncInfo Lookup(string name)
        {
            if (funcs.TryGetValue(name, out var f)) return f;
            using var cmd = new NpgsqlCommand(@"SELECT p.proname, p.proretset, format_type(p.prorettype, NULL),
                coalesce(p.proargnames, ARRAY[]::text[]), coalesce(p.proargmodes::text[], ARRAY[]::text[]),
                ARRAY(SELECT format_type(x, NULL) FROM unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) WITH ORDINALITY u(x, n) ORDER BY n)
                FROM pg_proc p JOIN pg_namespace s ON s.oid = p.pronamespace
                WHERE lower(p.proname) = lower($1) AND s.nspname NOT IN ('pg_catalog', 'information_schema') AND p.prokind = 'f'
                ORDER BY p.pronargs DESC LIMIT 1", pg, tx);
            cmd.Parameters.Add(new NpgsqlParameter { Value = name });
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read()) return null;
                f = new FuncInfo { Name = r.GetString(0), RetSet = r.GetBoolean(1), RetType = r.GetString(2) };
                var names = r.GetFieldValue<string[]>(3); var modes = r.GetFieldValue<string[]>(4); var types = r.GetFieldValue<string[]>(5);
                for (int i = 0; i < types.Length; i++)
                    f.Args.Add((i < names.Length ? names[i] : "", modes.Length > i ? modes[i][0] : 'i', types[i]));
            }
            funcs[name] = f;
            return f;
        }

        /// <summary>Runs a procedure (a PostgreSQL function, see the convention at the top).</summary>
        ProcResult CallProc(string procName, List<Var> args, bool inProc)
        {
            string name = Unquote(procName);
            var fi = Lookup(name) ?? throw new TsqlError(2812, $"Could not find stored procedure '{procName}'.");
            var ps = new List<NpgsqlParameter>(); var parts = new List<string>();
            var inArgs = fi.Args.Where(a => a.Mode == 'i' || a.Mode == 'b' || a.Mode == 'v').ToList();
            int pos = 0;
            foreach (var a in args)
            {
                var fa = string.IsNullOrEmpty(a.Name) ? (pos < inArgs.Count ? inArgs[pos] : default) : inArgs.FirstOrDefault(x => x.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase));
                pos++;
                if (fa.Name == null)
                {
                    if (fi.Args.Any(x => x.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase))) continue; // OUTPUT-only parameter
                    throw new TsqlError(8144, $"Procedure or function {procName} has too many arguments specified (@{a.Name} is not an argument of the PostgreSQL function {fi.Name}).");
                }
                bool tvp = a.Value is List<object[]>;
                ps.Add(MakeParam(tvp ? CompositeArray((List<object[]>)a.Value) : a.Value, tvp ? null : a.PgType));
                parts.Add($"\"{fa.Name}\" => CAST(${ps.Count} AS {fa.Type})");
            }
            string sql = $"SELECT * FROM \"{fi.Name}\"({string.Join(", ", parts)})";
            var res = new ProcResult();
            bool localTx = fi.HasCursor && tx == null;
            if (localTx) tx = pg.BeginTransaction();
            try
            {
                ResultSet main = null;
                RunCommand(sql, ps, rd => main = ReadSet(rd, null), "EXEC");
                var cursors = new List<string>(); object rows = null;
                if (fi.RetSet)
                {
                    if (fi.RetType == "refcursor") cursors.AddRange(main.Rows.Select(x => (string)x[0]));
                    else SendSet(main, inProc);
                }
                else if (fi.HasOutCols)
                {
                    var row = main.Rows.FirstOrDefault() ?? new object[main.Names.Count];
                    for (int i = 0; i < main.Names.Count; i++)
                    {
                        if (main.PgTypes[i] == "refcursor") { if (row[i] != null) cursors.Add((string)row[i]); }
                        else if (main.Names[i].Equals("return_value", StringComparison.OrdinalIgnoreCase)) res.Return = row[i];
                        else if (main.Names[i].Equals("rows_affected", StringComparison.OrdinalIgnoreCase)) rows = row[i];
                        else res.Outputs[main.Names[i]] = row[i];
                    }
                }
                else if (fi.RetType == "refcursor") { if (main.Rows.Count > 0 && main.Rows[0][0] != null) cursors.Add((string)main.Rows[0][0]); }
                else if (fi.RetType != "void" && main.Rows.Count > 0) { res.Return = main.Rows[0][0]; res.IsUdf = true; res.ReturnType = main.Types[0]; }
                foreach (var c in cursors)
                {
                    ResultSet set = null;
                    RunCommand($"FETCH ALL FROM \"{c.Replace("\"", "\"\"")}\"", new List<NpgsqlParameter>(), rd => set = ReadSet(rd, null), "EXEC");
                    SendSet(set, inProc);
                }
                if (rows != null) w.Done(TdsWriter.DoneMore | TdsWriter.DoneCount, 0xC5, Convert.ToInt64(rows, Inv), 0xFF);
                if (localTx) { tx.Commit(); tx = null; }
            }
            catch { if (localTx) { try { tx?.Rollback(); } catch { } tx = null; } throw; }
            return res;
        }

        static string CompositeArray(List<object[]> rows)
        {
            static string Q(string s) => "\"" + s.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
            return "{" + string.Join(",", rows.Select(r => Q("(" + string.Join(",", r.Select(v => v == null ? "" : Q(ToText(v)))) + ")"))) + "}";
        }

        // ------------------------------------------------------------ batches
        bool RunBatch(string sql, Ctx ctx)
        {
            Program.Log("batch: " + sql);
            try
            {
                ExecList(Translator.Parse(Translator.Tokenize(sql)), ctx);
                return true;
            }
            catch (ReturnSignal) { return true; }
            catch (Exception e) { WriteError(e, ""); return false; }
        }

        void ExecList(List<Stmt> list, Ctx ctx)
        {
            foreach (var s in list)
            {
                if (s.IsBlock) ExecList(s.Then, ctx);
                else if (s.IsIf)
                {
                    var ps = new List<NpgsqlParameter>();
                    var cond = Translator.Translate(s.T, v => VarRef(v, ctx, ps), null);
                    bool c = Convert.ToInt32(Scalar("SELECT CASE WHEN " + cond + " THEN 1 ELSE 0 END", ps).Value, Inv) == 1;
                    if (c) ExecList(s.Then, ctx); else if (s.Else != null) ExecList(s.Else, ctx);
                }
                else if (s.T.Count > 0) ExecSimple(s.T, ctx);
            }
        }

        void ExecSimple(List<Tok> t, Ctx ctx)
        {
            var f = t[0];
            if (f.Is("DECLARE")) { Declare(t, ctx); return; }
            if (f.Is("SET"))
            {
                if (t.Count > 2 && t[1].Kind == K.Var && !t[1].Text.StartsWith("@")) Assign(t[1].Text, t.GetRange(3, t.Count - 3), t[2].Text, ctx);
                return; // SET NOCOUNT / XACT_ABORT / ...: nothing to do
            }
            if (f.Is("EXEC") || f.Is("EXECUTE")) { ExecInBatch(t, ctx); return; }
            if (f.Is("BEGIN")) { BeginTx(); return; }
            if (f.Is("COMMIT")) { EndTx(true); return; }
            if (f.Is("ROLLBACK")) { EndTx(false); return; }
            if (f.Is("SAVE") || f.Is("PRINT")) return;
            if (f.Is("RETURN"))
            {
                if (t.Count > 1) { var ps = new List<NpgsqlParameter>(); ctx.Return = Scalar("SELECT " + Translator.Translate(t.GetRange(1, t.Count - 1), v => VarRef(v, ctx, ps), null), ps).Value; }
                throw new ReturnSignal();
            }
            if (f.Is("RAISERROR"))
                throw new TsqlError(50000, t.Count > 2 && t[2].Kind == K.Str ? t[2].Text : "RAISERROR");
            if (f.Is("SELECT") && t.Count > 2 && t[1].Kind == K.Var && t[2].IsOp("=")) { SelectAssign(t, ctx); return; }
            Query(t, ctx);
        }

        void Declare(List<Tok> t, Ctx ctx)
        {
            int i = 1;
            while (i < t.Count)
            {
                string name = t[i++].Text;
                if (i < t.Count && t[i].Is("AS")) i++;
                int st = i, d = 0;
                while (i < t.Count && !(d == 0 && (t[i].IsOp("=") || t[i].IsOp(",")))) { if (t[i].IsOp("(")) d++; else if (t[i].IsOp(")")) d--; i++; }
                if (st < t.Count && t[st].Is("TABLE"))
                {   // a table variable: a temporary table of the connection, made anew by each DECLARE
                    var tv = ctx.Vars[name] = new Var { Name = name, Table = "tv_" + name.ToLowerInvariant() };
                    RunCommand("DROP TABLE IF EXISTS " + tv.Table, new List<NpgsqlParameter>(), r => { }, "DROP");
                    RunCommand("CREATE TEMP TABLE " + tv.Table + " " + Translator.Translate(t.GetRange(st + 1, i - st - 1), x => x, null), new List<NpgsqlParameter>(), r => { }, "CREATE");
                    if (i < t.Count && t[i].IsOp(",")) i++;
                    continue;
                }
                ctx.Vars[name] = new Var { Name = name };
                if (i < t.Count && t[i].IsOp("="))
                {
                    int es = ++i; d = 0;
                    while (i < t.Count && !(d == 0 && t[i].IsOp(","))) { if (t[i].IsOp("(")) d++; else if (t[i].IsOp(")")) d--; i++; }
                    Assign(name, t.GetRange(es, i - es), "=", ctx);
                }
                if (i < t.Count && t[i].IsOp(",")) i++;
            }
        }

        void Assign(string name, List<Tok> expr, string op, Ctx ctx)
        {
            if (!ctx.Vars.TryGetValue(name, out var v)) throw new TsqlError(137, $"Must declare the scalar variable \"@{name}\".");
            var ps = new List<NpgsqlParameter>();
            string e = Translator.Translate(expr, x => VarRef(x, ctx, ps), null);
            if (op == "+=") e = VarRef(name, ctx, ps) + " + (" + e + ")";
            else if (op == "-=") e = VarRef(name, ctx, ps) + " - (" + e + ")";
            var (val, _) = Scalar("SELECT " + e, ps);
            v.Value = val; v.PgType = PgTypeOfValue(val) ?? v.PgType;
        }

        void SelectAssign(List<Tok> t, Ctx ctx)
        {
            var toks = new List<Tok>(t); var targets = new List<string>();
            int d = 0;
            for (int i = 1; i < toks.Count; i++)
            {
                if (toks[i].IsOp("(")) d++;
                else if (toks[i].IsOp(")")) d--;
                else if (d == 0 && toks[i].Is("FROM")) break;
                else if (d == 0 && (toks[i - 1].Is("SELECT") || toks[i - 1].IsOp(",")) && toks[i].Kind == K.Var && i + 1 < toks.Count && toks[i + 1].IsOp("="))
                { targets.Add(toks[i].Text); toks.RemoveRange(i, 2); i--; }
            }
            var ps = new List<NpgsqlParameter>();
            string sql = Translator.Translate(toks, x => VarRef(x, ctx, ps), null);
            ResultSet set = null;
            RunCommand(sql, ps, rd => set = ReadSet(rd, null), "SELECT");
            var row = set.Rows.LastOrDefault();
            if (row == null) return;
            for (int i = 0; i < targets.Count && i < row.Length; i++)
            {
                if (!ctx.Vars.TryGetValue(targets[i], out var v)) throw new TsqlError(137, $"Must declare the scalar variable \"@{targets[i]}\".");
                v.Value = row[i]; v.PgType = PgTypeOfValue(row[i]) ?? v.PgType;
            }
        }

        /// <summary>EXEC [@ret =] proc [@name =] value [OUTPUT], ... (as LINQ to SQL sends it).</summary>
        void ExecInBatch(List<Tok> t, Ctx ctx)
        {
            int i = 1; string retVar = null;
            if (i + 1 < t.Count && t[i].Kind == K.Var && t[i + 1].IsOp("=")) { retVar = t[i].Text; i += 2; }
            string proc = "";
            while (i < t.Count && t[i].IsName) { proc = t[i++].Text; if (i < t.Count && t[i].IsOp(".")) i++; else break; }
            var args = new List<Var>(); var outTargets = new Dictionary<string, string>();
            while (i < t.Count)
            {
                string pname = "";
                if (i + 1 < t.Count && t[i].Kind == K.Var && t[i + 1].IsOp("=")) { pname = t[i].Text; i += 2; }
                int st = i, d = 0;
                while (i < t.Count && !(d == 0 && t[i].IsOp(","))) { if (t[i].IsOp("(")) d++; else if (t[i].IsOp(")")) d--; i++; }
                var valToks = t.GetRange(st, i - st);
                bool output = valToks.Count > 1 && (valToks[^1].Is("OUTPUT") || valToks[^1].Is("OUT"));
                if (output) valToks.RemoveAt(valToks.Count - 1);
                var a = new Var { Name = pname, Output = output };
                if (valToks.Count == 1 && valToks[0].Kind == K.Var && ctx.Vars.TryGetValue(valToks[0].Text, out var src))
                { a.Value = src.Value; a.PgType = src.PgType; if (output) outTargets[pname] = valToks[0].Text; }
                else
                {
                    var ps = new List<NpgsqlParameter>();
                    var (v, _) = Scalar("SELECT " + Translator.Translate(valToks, x => VarRef(x, ctx, ps), null), ps);
                    a.Value = v; a.PgType = PgTypeOfValue(v);
                }
                args.Add(a);
                if (i < t.Count) i++;
            }
            var res = CallProc(proc, args, ctx.InProc);
            foreach (var kv in outTargets)
                if (res.Outputs.TryGetValue(kv.Key, out var o)) { var v = ctx.Vars[kv.Value]; v.Value = o; }
            if (retVar != null && ctx.Vars.TryGetValue(retVar, out var rv)) rv.Value = res.Return ?? (res.IsUdf ? null : (object)0);
        }

        void Query(List<Tok> t, Ctx ctx)
        {
            var ps = new List<NpgsqlParameter>(); var spell = new Dictionary<string, string>();
            string sql = Translator.Translate(t, x => VarRef(x, ctx, ps), spell);
            string kind = t[0].Text.ToUpperInvariant();
            RunCommand(sql, ps, rd =>
            {
                if (rd.FieldCount > 0) { var set = ReadSet(rd, spell); lastRowCount = set.Rows.Count; SendSet(set, ctx.InProc); }
                else
                {
                    lastRowCount = Math.Max(0, rd.RecordsAffected);
                    int cmd = kind == "INSERT" ? 0xC3 : kind == "DELETE" ? 0xC4 : kind == "UPDATE" ? 0xC5 : 0;
                    if (cmd != 0) w.Done(TdsWriter.DoneMore | TdsWriter.DoneCount, cmd, lastRowCount, (byte)(ctx.InProc ? 0xFF : 0xFD));
                }
            }, kind);
        }

        string VarRef(string name, Ctx ctx, List<NpgsqlParameter> ps)
        {
            if (name.StartsWith("@"))
            {
                switch (name.ToUpperInvariant())
                {
                    case "@ROWCOUNT": return lastRowCount.ToString(Inv);
                    case "@ERROR": return "0";
                    case "@TRANCOUNT": return tx != null ? "1" : "0";
                    case "@SPID": return "51";
                    case "@VERSION": return "'Microsoft SQL Server (PostgreSQL stand-in)'";
                }
                throw new TsqlError(137, $"@{name} is not supported by the stand-in.");
            }
            if (!ctx.Vars.TryGetValue(name, out var v)) throw new TsqlError(137, $"Must declare the scalar variable \"@{name}\".");
            if (v.Table != null) return v.Table;
            ps.Add(MakeParam(v.Value is List<object[]> rows ? CompositeArray(rows) : v.Value, v.PgType));
            return "$" + ps.Count.ToString(Inv);
        }

        // ------------------------------------------------------------ running on PostgreSQL
        (object Value, string PgType) Scalar(string sql, List<NpgsqlParameter> ps)
        {
            ResultSet set = null;
            RunCommand(sql, ps, rd => set = ReadSet(rd, null), "SELECT");
            return set.Rows.Count == 0 ? (null, null) : (set.Rows[0][0], set.PgTypes[0]);
        }

        void RunCommand(string sql, List<NpgsqlParameter> ps, Action<NpgsqlDataReader> onReader, string kind)
        {
            Program.Log("pg: " + sql + (ps.Count > 0 ? "  -- " + string.Join(", ", ps.Select(p => p.Value is string s && s.Length > 80 ? s.Substring(0, 80) + "..." : p.Value)) : ""));
            using var cmd = new NpgsqlCommand(sql, pg, tx) { CommandTimeout = 0 };
            foreach (var p in ps) cmd.Parameters.Add(p);
            bool sp = tx != null;
            if (sp) tx.Save("tsql_stmt");
            current = cmd;
            try
            {
                using (var r = cmd.ExecuteReader()) onReader(r);
                if (sp) tx.Release("tsql_stmt");
            }
            catch (PostgresException e)
            {
                current = null;
                if (sp)
                {
                    if (e.SqlState == "40P01" || e.SqlState == "40001") { try { EndTx(false); } catch { } }
                    else tx.Rollback("tsql_stmt");
                }
                throw MapError(e, kind, sql);
            }
            finally { current = null; }
        }

        ResultSet ReadSet(NpgsqlDataReader r, Dictionary<string, string> spell)
        {
            var rs = new ResultSet(); int n = r.FieldCount;
            var clr = new Type[n];
            for (int i = 0; i < n; i++)
            {
                string name = r.GetName(i);
                rs.Names.Add(spell != null && spell.TryGetValue(name, out var sp) ? sp : name);
                rs.PgTypes.Add(r.GetDataTypeName(i));
                try { clr[i] = r.GetFieldType(i); } catch { clr[i] = typeof(string); }
            }
            while (r.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++)
                {
                    if (r.IsDBNull(i)) continue;
                    try { row[i] = r.GetValue(i); } catch { try { row[i] = r.GetFieldValue<string>(i); } catch { } }
                }
                rs.Rows.Add(row);
            }
            for (int i = 0; i < n; i++) rs.Types.Add(TypeFor(clr[i], rs.PgTypes[i], rs.Names[i], rs.Rows, i));
            return rs;
        }

        void SendSet(ResultSet rs, bool inProc)
        {
            w.ColMetadata(rs.Names, rs.Types);
            foreach (var row in rs.Rows) w.Row(rs.Types, row);
            w.Done(TdsWriter.DoneMore | TdsWriter.DoneCount, 0xC1, rs.Rows.Count, (byte)(inProc ? 0xFF : 0xFD));
        }

        TdsType TypeFor(Type clr, string pgType, string name, List<object[]> rows, int col)
        {
            if (pgType == "xml") return TdsType.Xml;
            if (clr == typeof(int)) return TdsType.Int(4);
            if (clr == typeof(long)) return TdsType.Int(8);
            if (clr == typeof(short)) return TdsType.Int(tinyints.Contains(name.ToLowerInvariant()) ? 1 : 2);
            if (clr == typeof(byte)) return TdsType.Int(1);
            if (clr == typeof(bool)) return TdsType.Bit;
            if (clr == typeof(float)) return TdsType.Float(4);
            if (clr == typeof(double)) return TdsType.Float(8);
            if (clr == typeof(DateTime) || clr == typeof(DateTimeOffset) || clr == typeof(DateOnly)) return TdsType.DateTime;
            if (clr == typeof(Guid)) return TdsType.Guid;
            if (clr == typeof(byte[])) return TdsType.VarBinaryMax;
            if (clr == typeof(decimal))
            {
                int scale = 0;
                foreach (var row in rows) if (row[col] is decimal d) scale = Math.Max(scale, (decimal.GetBits(d)[3] >> 16) & 0xFF);
                return TdsType.Decimal((byte)scale);
            }
            return TdsType.NVarCharMax;
        }

        TdsType TypeForValue(object v) => TypeFor(v?.GetType() ?? typeof(string), null, "", new List<object[]> { new[] { v } }, 0);

        static TdsType ForReturn(TdsType t) => t.Code switch
        {
            0x23 or 0x63 or 0x62 or 0x1F or 0xF3 => TdsType.NVarCharMax,
            0x22 => TdsType.VarBinaryMax,
            0x28 => TdsType.DateTime,
            _ => t
        };

        static string PgTypeOf(TdsType t) => t.Code switch
        {
            0x26 or 0x30 or 0x34 or 0x38 or 0x7F => t.MaxLen <= 2 ? "smallint" : t.MaxLen == 4 ? "integer" : "bigint",
            0x68 or 0x32 => "boolean",
            0x6D => t.MaxLen == 4 ? "real" : "double precision",
            0x3B => "real",
            0x3E => "double precision",
            0x6E or 0x3C or 0x7A or 0x6A or 0x6C or 0x37 or 0x3F => "numeric",
            0x6F or 0x3D or 0x3A or 0x2A => "timestamp without time zone",
            0x28 => "date",
            0x29 => "time without time zone",
            0x2B => "timestamp with time zone",
            0x24 => "uuid",
            0xA5 or 0xAD or 0x22 => "bytea",
            _ => null
        };

        static string PgTypeOfValue(object v) => v switch
        {
            short or byte => "smallint", int => "integer", long => "bigint", bool => "boolean", decimal => "numeric",
            float => "real", double => "double precision", DateTime => "timestamp without time zone",
            Guid => "uuid", byte[] => "bytea", _ => null
        };

        static NpgsqlParameter MakeParam(object value, string pgType)
        {
            var p = new NpgsqlParameter();
            if (value == null || value is DBNull)
            {
                if (pgType == null) p.NpgsqlDbType = NpgsqlDbType.Unknown; else p.DataTypeName = pgType;
                p.Value = DBNull.Value;
                return p;
            }
            if (pgType == null) { p.NpgsqlDbType = NpgsqlDbType.Unknown; p.Value = ToText(value); return p; }
            p.DataTypeName = pgType;
            p.Value = pgType switch
            {
                "smallint" => Convert.ToInt16(value, Inv),
                "integer" => Convert.ToInt32(value, Inv),
                "bigint" => Convert.ToInt64(value, Inv),
                "boolean" => Convert.ToBoolean(value, Inv),
                "numeric" => Convert.ToDecimal(value, Inv),
                "real" => Convert.ToSingle(value, Inv),
                "double precision" => Convert.ToDouble(value, Inv),
                "timestamp without time zone" => DateTime.SpecifyKind(value is DateTimeOffset o ? o.DateTime : Convert.ToDateTime(value, Inv), DateTimeKind.Unspecified),
                "timestamp with time zone" => value is DateTimeOffset o2 ? o2.UtcDateTime : DateTime.SpecifyKind(Convert.ToDateTime(value, Inv), DateTimeKind.Utc),
                "date" => DateTime.SpecifyKind(Convert.ToDateTime(value, Inv).Date, DateTimeKind.Unspecified),
                _ => value
            };
            return p;
        }

        static string ToText(object v) => v switch
        {
            bool b => b ? "t" : "f",
            DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Inv),
            DateTimeOffset o => o.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", Inv),
            byte[] bytes => "\\x" + Convert.ToHexString(bytes),
            IFormattable f => f.ToString(null, Inv),
            _ => v.ToString()
        };

        // ------------------------------------------------------------ errors
        Exception MapError(PostgresException e, string kind, string sql)
        {
            string table = "dbo." + e.TableName, cons = e.ConstraintName;
            string dup = e.Detail != null && e.Detail.Contains(")=(") ? e.Detail.Substring(e.Detail.IndexOf(")=(") + 2).Replace(" already exists.", "") : "";
            if (kind != "INSERT" && kind != "UPDATE" && kind != "DELETE")
                kind = e.MessageText.StartsWith("update or delete") ? "DELETE" : e.MessageText.StartsWith("insert or update") ? "INSERT" : kind;
            switch (e.SqlState)
            {
                case "23505":
                    if (cons != null && (cons.EndsWith("_pkey") || cons.StartsWith("pk", StringComparison.OrdinalIgnoreCase)))
                        return new TsqlError(2627, $"Violation of PRIMARY KEY constraint '{cons}'. Cannot insert duplicate key in object '{table}'. The duplicate key value is {dup}.", 14);
                    if (cons != null && (cons.EndsWith("_key") || cons.StartsWith("uq", StringComparison.OrdinalIgnoreCase) || cons.StartsWith("ak", StringComparison.OrdinalIgnoreCase)))
                        return new TsqlError(2627, $"Violation of UNIQUE KEY constraint '{cons}'. Cannot insert duplicate key in object '{table}'. The duplicate key value is {dup}.", 14);
                    return new TsqlError(2601, $"Cannot insert duplicate key row in object '{table}' with unique index '{cons}'. The duplicate key value is {dup}.", 14);
                case "23503":
                    return kind == "DELETE" || e.MessageText.StartsWith("update or delete")
                        ? new TsqlError(547, $"The {kind} statement conflicted with the REFERENCE constraint \"{cons}\". The conflict occurred in database \"{db}\", table \"{table}\".")
                        : new TsqlError(547, $"The {kind} statement conflicted with the FOREIGN KEY constraint \"{cons}\". The conflict occurred in database \"{db}\", table \"{table}\".");
                case "40P01": case "40001":
                    return new TsqlError(1205, "Transaction (Process ID 51) was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.", 13);
                case "57014": return new TsqlError(-2, "Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding.", 11);
                case "55P03": return new TsqlError(1222, "Lock request time out period exceeded.");
                case "23502": return new TsqlError(515, $"Cannot insert the value NULL into column '{e.ColumnName}', table '{db}.{table}'; column does not allow nulls. {kind} fails.");
                case "22001": return new TsqlError(8152, "String or binary data would be truncated.");
                case "22003": return new TsqlError(8115, "Arithmetic overflow error converting expression to data type. " + e.MessageText);
                case "22012": return new TsqlError(8134, "Divide by zero error encountered.");
                case "P0001": return new TsqlError(int.TryParse(e.Hint, out var n) ? n : 50000, e.MessageText);
                case "42P01": return new TsqlError(208, $"Invalid object name. {e.MessageText} [SQL: {sql}]");
                case "42703": return new TsqlError(207, $"Invalid column name. {e.MessageText} [SQL: {sql}]");
                case "42883": return new TsqlError(4121, $"Cannot find the function. {e.MessageText} [SQL: {sql}]");
                case "42601": return new TsqlError(102, $"Incorrect syntax. {e.MessageText} [SQL: {sql}]");
            }
            return new TsqlError(50000, $"{e.MessageText} (PostgreSQL {e.SqlState}) [SQL: {sql}]");
        }

        void WriteError(Exception e, string proc)
        {
            Program.Log("error: " + e);
            if (e is TsqlError te) w.Error(te.Number, te.Class, te.Message, proc);
            else if (e is PostgresException pe && MapError(pe, "", "") is TsqlError m) w.Error(m.Number, m.Class, m.Message, proc);
            else w.Error(50000, 16, e.GetType().Name + ": " + e.Message, proc);
        }
    }
}
