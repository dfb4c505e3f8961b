/*
 * Checks AMO_Server against a local server: connecting and failing to connect, the database, role,
 * trace and assembly lists keyed by server and ID, and the user and session lists read from the
 * server's sessions. Each test connects through Connect. Some tests connect a second client to see
 * how the sessions of other clients are counted and listed. Parallel runs are switched off because
 * session counts depend on which clients are connected at the moment of the check.
 */
using System;
using System.Linq;
using VALMEDEX;
using Xunit;

// The stand-in server's session table is shared by every test of the run.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VALMEDEX.Tests
{
    public class AMO_ServerTests
    {
        /// <summary>
        /// Defaults to localhost. Since AMOConnection throws on an unreachable server, callers get
        /// either a connected server or an exception.
        /// </summary>
        private static AMO_Server Connect(string name = "localhost")
        {
            AMO_Server server = new AMO_Server();
            server.AMOConnection(name);
            return server;
        }

        [Fact]
        public void ConnectsToTheServerAndDescribesIt()
        {
            AMO_Server server = Connect();

            Assert.True(server.Isconnected());
            Assert.Equal("localhost", server.ServerName());
            Assert.Equal("Analysis Services stand-in 13.0.5026.0", server.ServerInfo());
            Assert.NotNull(server.amoserver());
        }

        [Fact]
        public void DotConnectsToThisMachine()
        {
            // A dot stands for this machine, so ServerName reports the machine name instead of the
            // dot.
            Assert.Equal(Environment.MachineName, Connect(".").ServerName());
        }

        [Fact]
        public void AServerThatCannotBeReachedFailsWithAMOConnectionAndStaysDisconnected()
        {
            AMO_Server server = new AMO_Server();

            // Assert.Throws<Exception> only matches the exact Exception type, so a failure raised
            // as a derived type would not pass.
            Exception error = Assert.Throws<Exception>(() => server.AMOConnection("nosuchserver"));

            Assert.Equal("AMOConnection", error.Message);
            // After the failure the object is still usable: it reports disconnected, a null
            // server, an empty description, a null database list and false for HasDataBases.
            Assert.False(server.Isconnected());
            Assert.Null(server.amoserver());
            Assert.Equal(string.Empty, server.ServerInfo());
            Assert.Null(server.DataBases());
            Assert.False(server.HasDataBases());
        }

        [Fact]
        public void ListsDatabasesRolesTracesAndAssembliesKeyedByServerAndID()
        {
            AMO_Server server = Connect();

            Assert.True(server.HasDataBases() && server.HasRoles() && server.HasTraces() && server.HasAssemblies());
            // Database keys join the server name and the database ID, so Inventory appears under
            // its ID, Inventory_1.
            Assert.Equal(new[] { @"localhost\Inventory_1", @"localhost\Sales" }, server.DataBases().Keys);
            // Inventory's ID is not its name; its wrapper finds it by ID.
            Assert.Equal("Inventory", ((AMO_Database)server.DataBases().Values[0].LevelObject).amodatabase().Name);
            // Roles and traces carry wrapper objects as their LevelObject, which the next test
            // casts and reads.
            Assert.Equal(new[] { "Administrators" }, server.Roles().Values.Select(k => k.Name));
            Assert.Equal(new[] { "FlightRecorder", "QueryAudit" }, server.Traces().Values.Select(k => k.Name));
            Assert.Equal(new[] { "ExcelFunctions", "SpatialHelpers" }, server.Assemblies().Values.Select(k => k.Name));
            // An assembly entry, unlike a role or trace, carries the library's Assembly object
            // itself as its LevelObject.
            Assert.IsType<Microsoft.AnalysisServices.Assembly>(server.Assemblies().Values[0].LevelObject);
        }

        [Fact]
        public void ListsRoleMembersAndTraceEvents()
        {
            AMO_Server server = Connect();

            // Values[0] is the only role, Administrators, and the first trace, FlightRecorder.
            AMO_Roles role = (AMO_Roles)server.Roles().Values[0].LevelObject;
            AMO_Traces trace = (AMO_Traces)server.Traces().Values[0].LevelObject;

            Assert.True(role.HasMembers());
            Assert.Equal(new[] { @"CONTOSO\admin", @"CONTOSO\ops" }, role.Members().Values.Select(k => k.Name));
            Assert.True(trace.HasEvents());
            // Event keys join the trace name with each event's number.
            Assert.Equal(new[] { @"FlightRecorder\10", @"FlightRecorder\15" }, trace.Events().Keys);
        }

        [Fact]
        public void UsersAndSessionsShowOtherClientsOnly()
        {
            AMO_Server server = Connect();
            // The count is taken before the second client connects, so sessions left over from
            // earlier tests do not change the result.
            int before = server.SessionCount();

            AMO_Server other = Connect();

            // The other client's AMO and ADOMD sessions count for this one, never its own.
            Assert.Equal(before + 2, server.SessionCount());
            Assert.True(server.HasSessions());
            // User keys write the domain and user name with a forward slash; Sessions is given the
            // backslash form again.
            string me = (Environment.UserDomainName + "\\" + Environment.UserName).Replace("\\", "/");
            Assert.Contains(@"localhost\" + me, server.Users().Keys);
            Assert.Contains(@"localhost\CONTOSO/bob", server.Users().Keys);
            // This connection's own session is left out of its user's list, while the second
            // client, under the same user, is listed.
            Assert.DoesNotContain(server.Sessions(me.Replace("/", "\\")).Values, k => ((AMO_SessionData)k.LevelObject).SESSION_ID == server.amoserver().SessionID);
            Assert.Contains(server.Sessions(me.Replace("/", "\\")).Values, k => ((AMO_SessionData)k.LevelObject).SESSION_ID == other.amoserver().SessionID);
        }

        [Fact]
        public void SessionsReadsEachColumnOfOneUser()
        {
            AMO_Server server = Connect();

            // Each value's LevelObject is an AMO_SessionData row that carries the session columns
            // read below.
            AMO_SessionData[] bob = server.Sessions(@"CONTOSO\bob").Values.Select(k => (AMO_SessionData)k.LevelObject).ToArray();

            Assert.Equal(2, bob.Length);
            Assert.All(bob, s => Assert.Equal(@"CONTOSO\bob", s.SESSION_USER_NAME));
            Assert.Equal(new[] { "Inventory", "Sales" }, bob.Select(s => s.SESSION_CURRENT_DATABASE).OrderBy(d => d));
            Assert.Contains(bob, s => s.SESSION_USED_MEMORY == 512 && s.SESSION_LAST_COMMAND == "SELECT [Measures].[Stock] ON 0 FROM [Inventory]");
            Assert.All(bob, s => Assert.Equal(0, s.SESSION_STATUS));

            // Two sessions on one connection are two rows.
            AMO_SessionData[] erin = server.Sessions(@"CONTOSO\erin").Values.Select(k => (AMO_SessionData)k.LevelObject).ToArray();
            Assert.Equal(2, erin.Length);
            Assert.Single(erin.Select(s => s.SESSION_CONNECTION_ID).Distinct());
        }

        [Fact]
        public void AUserNameWithAQuoteFindsItsSessions()
        {
            // The quote in the user name must not break the lookup; exactly one session comes
            // back.
            Assert.Single(Connect().Sessions(@"CONTOSO\o'neil"));
        }
    }
}
