// Stand-in for Analysis Services: the ADOMD.NET side (Microsoft.AnalysisServices.AdomdClient).
// Only the types and members that the parts call; statements run on the stand-in server's live
// session table.
using System;
using System.Collections.Generic;
using System.Data;

namespace Microsoft.AnalysisServices.AdomdClient
{
    public class AdomdException : Exception
    {
        public AdomdException(string message) : base(message) { }
    }

    public class AdomdConnection
    {
        private StandinServer host;
        private StandinSession session;

        public AdomdConnection() { }

        public AdomdConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        public string SessionID => session?.Id;

        /// <summary>Opens a session on the server that "Data Source" names.</summary>
        public void Open()
        {
            StandinServer server = StandinServer.For(ConnectionString);
            if (server == null)
            {
                // ADOMD.NET raises AdomdConnectionException, a subclass of AdomdException, when it
                // cannot connect; this stub throws the base AdomdException.
                throw new AdomdException("A connection cannot be made to " + StandinServer.Part(ConnectionString, "Data Source") + ".");
            }
            host = server;
            session = server.Open(ConnectionString);
        }

        /// <summary>Ends the connection's session on the server.</summary>
        public void Close()
        {
            if (session != null)
            {
                host.Close(session);
                session = null;
            }
        }

        /// <summary>A new, closed connection with the same connection string.</summary>
        public AdomdConnection Clone()
        {
            return new AdomdConnection(ConnectionString);
        }

        public AdomdCommand CreateCommand()
        {
            return new AdomdCommand(this);
        }

        internal AdomdDataReader Run(string text, CommandBehavior behavior)
        {
            if (session == null || session.Ended)
            {
                throw new AdomdException("The connection is not open.");
            }
            try
            {
                host.Query(session, text, out string[] columns, out List<object[]> rows);
                return new AdomdDataReader(columns, rows, (behavior & CommandBehavior.CloseConnection) != 0 ? this : null);
            }
            catch (FormatException ex)
            {
                throw new AdomdException(ex.Message);
            }
        }
    }

    public class AdomdCommand
    {
        private readonly AdomdConnection connection;

        internal AdomdCommand(AdomdConnection connection)
        {
            this.connection = connection;
        }

        public string CommandText { get; set; }

        public CommandType CommandType { get; set; }

        public AdomdDataReader ExecuteReader()
        {
            return ExecuteReader(CommandBehavior.Default);
        }

        /// <summary>With CloseConnection, closing the reader closes the connection.</summary>
        public AdomdDataReader ExecuteReader(CommandBehavior behavior)
        {
            return connection.Run(CommandText, behavior);
        }
    }

    public class AdomdDataReader
    {
        private readonly string[] columns;
        private readonly List<object[]> rows;
        private readonly AdomdConnection closes;
        private int row = -1;

        internal AdomdDataReader(string[] columns, List<object[]> rows, AdomdConnection closes)
        {
            this.columns = columns;
            this.rows = rows;
            this.closes = closes;
        }

        /// <summary>Always -1: the count is known only by reading the rows.</summary>
        public int RecordsAffected => -1;

        public bool Read()
        {
            return ++row < rows.Count;
        }

        public void Close()
        {
            // This Close only closes the connection, and only when the reader came from
            // ExecuteReader with CloseConnection; the rows stay readable afterwards, unlike
            // ADOMD.NET, whose closed reader refuses further reads.
            closes?.Close();
        }

        public object GetValue(int ordinal)
        {
            return rows[row][ordinal];
        }

        public object this[int ordinal] => GetValue(ordinal);

        public object this[string name]
        {
            get
            {
                int i = Array.FindIndex(columns, c => c.Equals(name, StringComparison.OrdinalIgnoreCase));
                if (i < 0) throw new ArgumentException("No column " + name, nameof(name));
                return GetValue(i);
            }
        }
    }
}
