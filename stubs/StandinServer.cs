// Stand-in for Analysis Services: the server side. A server is the file <name>.xml in the folder
// that SSAS_STANDIN_DIR names (default: ssas beside the program); it holds the object tree and may
// list sessions of other clients. Sessions are live and shared by every connection of the process;
// the discover_sessions and discover_commands DMVs and the Cancel command work on them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Microsoft.AnalysisServices
{
    internal sealed class StandinSession
    {
        public string Id { get; } = Guid.NewGuid().ToString().ToUpperInvariant();
        public int ConnectionId { get; set; }
        public int Spid { get; set; }
        /// <summary>
        /// Every session is charged to the user running this process unless a Session element in
        /// the file names another; no credentials in the connection string are read, while the
        /// server reports the user who authenticated.
        /// </summary>
        public string User { get; set; } = Environment.UserDomainName + "\\" + Environment.UserName;
        public string Database { get; set; } = "";
        /// <summary>
        /// Stays 0 unless a Session element in the server file sets it; nothing here measures
        /// memory.
        /// </summary>
        public int UsedMemory { get; set; }
        public DateTime StartTime { get; } = DateTime.Now;
        public DateTime LastCommandStartTime { get; set; } = DateTime.Now;
        public string LastCommand { get; set; } = "";
        public int CommandCount { get; set; }
        public long CpuTimeMs { get; set; }
        public long LastCommandCpuTimeMs { get; set; }
        /// <summary>The command in progress, or null when the session is idle.</summary>
        public string Command { get; set; }
        public bool Ended { get; set; }
    }

    internal sealed class StandinServer
    {
        private static readonly Dictionary<string, StandinServer> servers = new Dictionary<string, StandinServer>(StringComparer.OrdinalIgnoreCase);
        private static readonly string[] SessionColumns = {
            "SESSION_ID", "SESSION_SPID", "SESSION_CONNECTION_ID", "SESSION_USER_NAME", "SESSION_CURRENT_DATABASE",
            "SESSION_USED_MEMORY", "SESSION_START_TIME", "SESSION_ELAPSED_TIME_MS", "SESSION_LAST_COMMAND_START_TIME",
            "SESSION_LAST_COMMAND", "SESSION_COMMAND_COUNT", "SESSION_CPU_TIME_MS", "SESSION_LAST_COMMAND_CPU_TIME_MS",
            "SESSION_STATUS" };
        private static readonly string[] CommandColumns = { "SESSION_SPID", "COMMAND_TEXT" };

        private readonly string file;
        private readonly List<StandinSession> sessions = new List<StandinSession>();
        private int lastConnectionId;
        private int lastSpid;

        private StandinServer(string file)
        {
            this.file = file;
            // Session elements in the file are read only this once, on the first For for this
            // server. Fill cannot set Id or StartTime, which have no setter, so each such session
            // gets a fresh Id and this moment as its start, and its last command is dated to that
            // start.
            foreach (XElement e in Load().Elements("Session"))
            {
                StandinSession s = Open(null);
                Fill(s, e);
                s.LastCommandStartTime = s.StartTime;
            }
        }

        /// <summary>
        /// Finds the server that the connection string's Data Source names; null when it has no file.
        /// This machine's name, "." and "localhost" all reach localhost.xml.
        /// </summary>
        public static StandinServer For(string connectionString)
        {
            string name = Part(connectionString, "Data Source") ?? "";
            if (name == "." || name.Equals("localhost", StringComparison.OrdinalIgnoreCase) || name.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase))
            {
                name = "localhost";
            }
            string dir = Environment.GetEnvironmentVariable("SSAS_STANDIN_DIR");
            if (string.IsNullOrEmpty(dir))
            {
                dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ssas");
            }
            string file = Path.GetFullPath(Path.Combine(dir, name + ".xml"));
            lock (servers)
            {
                if (!servers.TryGetValue(file, out StandinServer server))
                {
                    if (name.Length == 0 || !File.Exists(file))
                    {
                        return null;
                    }
                    server = new StandinServer(file);
                    servers.Add(file, server);
                }
                return server;
            }
        }

        /// <summary>One "key=value" part of a connection string, the key compared without case.</summary>
        public static string Part(string connectionString, string key)
        {
            foreach (string part in (connectionString ?? "").Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase))
                {
                    return part.Substring(eq + 1).Trim();
                }
            }
            return null;
        }

        /// <summary>Re-reads the server's file.</summary>
        public XElement Load()
        {
            // Read as a stream: a named instance's file name holds a backslash, which a URI would
            // turn into a folder.
            using (FileStream stream = File.OpenRead(file))
            {
                return XDocument.Load(stream).Root;
            }
        }

        public StandinSession Open(string connectionString)
        {
            lock (sessions)
            {
                StandinSession s = new StandinSession { ConnectionId = ++lastConnectionId, Spid = ++lastSpid, Database = Part(connectionString, "Initial Catalog") ?? "" };
                sessions.Add(s);
                return s;
            }
        }

        /// <summary>Ends a session: it leaves the session table.</summary>
        public void Close(StandinSession s)
        {
            lock (sessions)
            {
                s.Ended = true;
                sessions.Remove(s);
            }
        }

        /// <summary>
        /// Runs a DMV statement on the caller's session:
        /// SELECT [DISTINCT] columns|* FROM table [WHERE col =|&lt;&gt; literal [AND ...]] [ORDER BY col].
        /// </summary>
        public void Query(StandinSession caller, string text, out string[] columns, out List<object[]> rows)
        {
            Begin(caller, text);
            try
            {
                List<string> tokens = Regex.Matches(text ?? "", @"'(?:[^']|'')*'|<>|[=,*]|[^\s=<>,*']+").Cast<Match>().Select(m => m.Value).ToList();
                int at = 0;
                Func<string, bool> take = word =>
                {
                    bool match = at < tokens.Count && tokens[at].Equals(word, StringComparison.OrdinalIgnoreCase);
                    if (match) at++;
                    return match;
                };
                Func<string> next = () =>
                {
                    if (at >= tokens.Count) throw new FormatException("Unexpected end of statement: " + text);
                    return tokens[at++];
                };
                if (!take("SELECT")) throw new FormatException("Only SELECT statements are supported: " + text);
                bool distinct = take("DISTINCT");
                List<string> select = new List<string>();
                do { select.Add(next()); } while (take(","));
                if (!take("FROM")) throw new FormatException("FROM expected: " + text);
                string table = next().ToLowerInvariant();
                // Only these two DMVs exist here; any other $system table is rejected with
                // FormatException, which AdomdConnection turns into AdomdException.
                string[] all = table == "$system.discover_sessions" ? SessionColumns : table == "$system.discover_commands" ? CommandColumns : null;
                if (all == null) throw new FormatException("Unknown table " + table);
                Func<string, int> column = name =>
                {
                    int i = Array.FindIndex(all, c => c.Equals(name, StringComparison.OrdinalIgnoreCase));
                    if (i < 0) throw new FormatException("Unknown column " + name);
                    return i;
                };
                List<Func<object[], bool>> where = new List<Func<object[], bool>>();
                if (take("WHERE"))
                {
                    do
                    {
                        int c = column(next());
                        string op = next();
                        string literal = next();
                        if (literal.StartsWith("'")) literal = literal.Substring(1, literal.Length - 2).Replace("''", "'");
                        if (op != "=" && op != "<>") throw new FormatException("Only = and <> are supported: " + text);
                        // Every value is compared as invariant text without case, so SESSION_SPID
                        // = 12 and SESSION_SPID = '12' both match the session with SPID 12, but
                        // 12.0 matches none.
                        bool equal = op == "=";
                        where.Add(row => string.Equals(Convert.ToString(row[c], CultureInfo.InvariantCulture), literal, StringComparison.OrdinalIgnoreCase) == equal);
                    } while (take("AND"));
                }
                int order = -1;
                if (take("ORDER"))
                {
                    if (!take("BY")) throw new FormatException("BY expected: " + text);
                    order = column(next());
                }
                if (at < tokens.Count) throw new FormatException("Unexpected " + tokens[at] + ": " + text);

                int[] picked = select.Count == 1 && select[0] == "*" ? Enumerable.Range(0, all.Length).ToArray() : select.Select(column).ToArray();
                IEnumerable<object[]> found;
                lock (sessions)
                {
                    found = (all == SessionColumns
                        ? sessions.Select(SessionRow)
                        : sessions.Where(s => s.Command != null).Select(s => new object[] { s.Spid, s.Command })).ToList();
                }
                found = found.Where(row => where.All(w => w(row)));
                if (order >= 0) found = found.OrderBy(row => row[order]);
                rows = found.Select(row => picked.Select(i => row[i]).ToArray()).ToList();
                if (distinct)
                {
                    rows = rows.GroupBy(row => string.Join("\u0001", row.Select(v => Convert.ToString(v, CultureInfo.InvariantCulture)))).Select(g => g.First()).ToList();
                }
                columns = picked.Select(i => all[i]).ToArray();
            }
            finally
            {
                End(caller);
            }
        }

        /// <summary>
        /// Runs an XMLA command on the caller's session. Only Cancel is known: with ConnectionID it
        /// ends that session, with SPID it ends the command in progress on that session.
        /// </summary>
        public void Execute(StandinSession caller, string command)
        {
            Begin(caller, command);
            try
            {
                XElement cancel = XElement.Parse(command);
                if (cancel.Name.LocalName != "Cancel") throw new AmoException("The stand-in runs only Cancel commands.");
                string connection = cancel.Elements().Where(e => e.Name.LocalName == "ConnectionID").Select(e => e.Value.Trim()).FirstOrDefault();
                // Only ConnectionID and SPID are read; a SessionID or CancelAssociated element in
                // the Cancel is ignored, though XMLA defines both.
                string spid = cancel.Elements().Where(e => e.Name.LocalName == "SPID").Select(e => e.Value.Trim()).FirstOrDefault();
                lock (sessions)
                {
                    foreach (StandinSession s in sessions.ToList())
                    {
                        if (connection != null && s.ConnectionId.ToString(CultureInfo.InvariantCulture) == connection)
                        {
                            Close(s);
                        }
                        else if (spid != null && s.Spid.ToString(CultureInfo.InvariantCulture) == spid)
                        {
                            s.Command = null;
                        }
                    }
                }
            }
            catch (System.Xml.XmlException ex)
            {
                throw new AmoException(ex.Message);
            }
            finally
            {
                End(caller);
            }
        }

        private void Begin(StandinSession caller, string text)
        {
            lock (sessions)
            {
                caller.LastCommand = text ?? "";
                caller.LastCommandStartTime = DateTime.Now;
                caller.CommandCount++;
                caller.Command = text ?? "";
            }
        }

        private void End(StandinSession caller)
        {
            lock (sessions)
            {
                // SESSION_LAST_COMMAND_CPU_TIME_MS and SESSION_CPU_TIME_MS come from the
                // wall-clock time between Begin and End, not from processor time as the server
                // reports them.
                caller.LastCommandCpuTimeMs = (long)(DateTime.Now - caller.LastCommandStartTime).TotalMilliseconds;
                caller.CpuTimeMs += caller.LastCommandCpuTimeMs;
                caller.Command = null;
            }
        }

        private static object[] SessionRow(StandinSession s)
        {
            return new object[] {
                s.Id, s.Spid, s.ConnectionId, s.User, s.Database,
                s.UsedMemory, s.StartTime, (long)(DateTime.Now - s.StartTime).TotalMilliseconds, s.LastCommandStartTime,
                s.LastCommand, s.CommandCount, s.CpuTimeMs, s.LastCommandCpuTimeMs,
                s.Command != null ? 1 : 0 };
        }

        /// <summary>Sets each property of target that an attribute of e names.</summary>
        public static void Fill(object target, XElement e)
        {
            foreach (XAttribute a in e.Attributes())
            {
                PropertyInfo p = target.GetType().GetProperty(a.Name.LocalName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
                if (p == null || !p.CanWrite) continue;
                p.SetValue(target, p.PropertyType.IsEnum ? Enum.Parse(p.PropertyType, a.Value) : Convert.ChangeType(a.Value, p.PropertyType, CultureInfo.InvariantCulture));
            }
        }
    }
}
