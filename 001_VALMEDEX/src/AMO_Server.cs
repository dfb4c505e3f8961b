/*
 * Connects to an Analysis Services instance twice: once through AMO for the object model and once
 * through ADOMD.NET for DMV queries. It exposes the server's databases, roles, traces, assemblies,
 * users and sessions as sorted AMO_Key lists. AMOConnection must run first: the object-model
 * methods return false, empty text or null without an AMO connection, while SessionCount uses both
 * connection objects with no check. Session and user queries read $system.discover_sessions and
 * exclude the session IDs of both of this object's connections. Database, role and trace entries
 * carry freshly built wrapper objects in LevelObject, and session entries carry AMO_SessionData
 * rows.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using Microsoft.AnalysisServices;
using Microsoft.AnalysisServices.AdomdClient;

namespace VALMEDEX
{
    #region AMO_Server
    public class AMO_Server
    {
        /// <summary>
        /// Parts for ConnectionStringBuilder: each key ends with '=' and each pair is closed by
        /// ConnectionBreak.
        /// </summary>
        private const string ConnectionBreak = ";";
        private const string Connection_Provider = "Provider=";
        private const string Connection_Password = "Password=";
        private const string Connection_UserID = "User ID=";
        private const string Connection_PersistSecurityInfo = "Persist Security Info=";
        private const string Connection_DataSource = "Data Source=";
        private const string Connection_ApplicationName = "Application Name=";
        private const string Connection_WorkstationID = "Workstation ID=";
        private const string Connection_IntegratedSecurity = "Integrated Security=";
        private const string DMV_Connections = "";
        /// <summary>
        /// Keywords and column names that SessionCount, Users and Sessions join with spaces into
        /// DMV query text against the session table.
        /// </summary>
        private const string DMV_Select = "SELECT";
        private const string DMV_From = "FROM";
        private const string DMV_SessionTable = "$system.discover_sessions";
        private const string DMV_SESSION_ID = "SESSION_ID";
        private const string DMV_And = "AND";
        private const string DMV_Where = "WHERE";
        private const string DMV_SESSION_USER_NAME = "SESSION_USER_NAME";
        private const string DMV_SESSION_CONNECTION_ID = "SESSION_CONNECTION_ID";
        private const string DMV_SESSION_STATUS = "SESSION_STATUS";
        private const string DMV_Distinct = "DISTINCT";
        private const string DMV_SESSION_CURRENT_DATABASE = "SESSION_CURRENT_DATABASE";
        private const string DMV_SESSION_USED_MEMORY = "SESSION_USED_MEMORY";
        private const string DMV_SESSION_START_TIME = "SESSION_START_TIME";
        private const string DMV_SESSION_LAST_COMMAND_START_TIME = "SESSION_LAST_COMMAND_START_TIME";
        private const string DMV_SESSION_LAST_COMMAND = "SESSION_LAST_COMMAND";
        private const string DMV_SESSION_SPID = "SESSION_SPID";

        #region AMO_Server variables

        /// <summary>
        /// Both connection objects are replaced on each AMOConnection call. If Connect throws,
        /// amoServer stays disconnected, so the guarded methods then return false, empty text or
        /// null.
        /// </summary>
        private Microsoft.AnalysisServices.Server amoServer = null;
        /// <summary>
        /// Used only for DMV queries through Getadomddata; its SessionID is excluded from session
        /// results so the query connection itself is not listed.
        /// </summary>
        private Microsoft.AnalysisServices.AdomdClient.AdomdConnection adomdcon = null;

        #endregion //AMO_Server variables

        #region AMO_Server functions

        /// <summary>
        /// Opens the AMO connection first and then the ADOMD connection with the same connection
        /// string, so a failure in the first leaves the second unopened. Only AmoException and
        /// AdomdException are wrapped, in an Exception whose message names the failing step and
        /// whose inner exception is the original; other exceptions pass through unchanged.
        /// </summary>
        public void AMOConnection(string ServerName)
        {
            string ProviderName = "MSOLAP";
            Boolean ConnectionIS = true;
            Boolean ConnectionPSI = false;
            string ApplicationName = "JALTALOR AMO";
            string HostName = System.Environment.MachineName;
            string Userid = System.Environment.UserDomainName + "\\" + System.Environment.UserName;
            amoServer = new Microsoft.AnalysisServices.Server();
            adomdcon = new Microsoft.AnalysisServices.AdomdClient.AdomdConnection();
            // A lone dot is replaced with this machine's name before it becomes the Data Source.
            if (ServerName == ".")
            {
                ServerName = System.Environment.MachineName;
            }
            try
            {
                amoServer.Connect(ConnectionStringBuilder(ProviderName, ConnectionIS, ConnectionPSI, Userid, string.Empty, ServerName, string.Empty, ApplicationName, HostName));
            }
            catch (AmoException exceptionerror)
            {
                throw new Exception("AMOConnection", exceptionerror);
            }

            try
            {
                adomdcon.ConnectionString = ConnectionStringBuilder(ProviderName, ConnectionIS, ConnectionPSI, Userid, string.Empty, ServerName, string.Empty, ApplicationName, HostName);
                adomdcon.Open();
            }
            catch (AdomdException exceptionerror)
            {
                throw new Exception("ADOMDConnection", exceptionerror);
            }
        }

        /// <summary>
        /// Returns empty text rather than null when there is no connection, so callers need no null
        /// check.
        /// </summary>
        public string ServerName()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    return amoServer.Name;
                }
                else
                {
                    return string.Empty;
                }
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Null until connected; SetAMORole and SetAMOTrace call Isconnected before using this
        /// result.
        /// </summary>
        public Microsoft.AnalysisServices.Server amoserver()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    return amoServer;
                }
            }
            return null;
        }

        public Boolean Isconnected()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Reports product name and version only when the server holds at least one database; a
        /// connected server with no databases also yields empty text.
        /// </summary>
        public string ServerInfo()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    if (amoServer.Databases.Count > 0)
                    {
                        return amoserver().ProductName + " " + amoserver().Version.ToString();
                    }
                    else
                    {
                        return string.Empty;
                    }
                }
                else
                {
                    return string.Empty;
                }
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// This method and the next three need a live AMO connection and return false otherwise, so
        /// a false result does not tell an empty collection from a missing connection.
        /// </summary>
        public bool HasDataBases()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    if (amoServer.Databases.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        public bool HasTraces()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    if (amoServer.Traces.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        public bool HasRoles()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    if (amoServer.Roles.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        public bool HasAssemblies()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    if (amoServer.Assemblies.Count > 0)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the DMV query through SessionCount on every call; the count is not cached.
        /// </summary>
        public bool HasSessions()
        {
            if (SessionCount() > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Counts the other sessions, excluding both of this object's connections. If the reader
        /// reports RecordsAffected above zero, that figure is used; if below zero, the rows are
        /// read one by one, so -1 with three rows gives 3; exactly zero leaves the count at 0. A
        /// null reader, from an AdomdException, also gives 0.
        /// </summary>
        public int SessionCount()
        {
            int System_Sessions = 0;
            AdomdDataReader adomddata = Getadomddata(DMV_Select + " " + DMV_SESSION_ID + " " + DMV_From + " " + DMV_SessionTable + " " + DMV_Where + " " + DMV_SESSION_ID + "<>'" + adomdcon.SessionID + "' " + DMV_And + " " + DMV_SESSION_ID + "<>'" + amoServer.SessionID + "'");
            if (adomddata != null)
            {
                if (adomddata.RecordsAffected > 0)
                {
                    System_Sessions = adomddata.RecordsAffected;
                }
                else if (adomddata.RecordsAffected < 0)
                {
                    int i = 0;
                    while (adomddata.Read())
                    {
                        i++;
                    }
                    System_Sessions = i;
                }
                adomddata.Close();
            }
            return System_Sessions;
        }

        /// <summary>
        /// Returns null instead of throwing when ADOMD reports an error, and SessionCount, Users
        /// and Sessions each check for that. The caller owns the open reader and must close it.
        /// </summary>
        private AdomdDataReader Getadomddata(String sCommand)
        {
            try
            {
                AdomdCommand adomdCom = adomdcon.CreateCommand();
                adomdCom.CommandText = sCommand;
                return adomdCom.ExecuteReader();
            }
            catch (Microsoft.AnalysisServices.AdomdClient.AdomdException)
            {
                return null;
            }
        }

        /// <summary>
        /// Each database node carries an AMO_Database wrapper, set up by ID, as its LevelObject;
        /// keys are "server name\database ID".
        /// </summary>
        public SortedList<string, AMO_Key> DataBases()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                    foreach (Database DB in amoServer.Databases)
                    {
                        AMO_Database AMODB = new AMO_Database();
                        AMODB.SetAMODatabase(this, DB.ID);
                        AMO_Key mykeyval = new AMO_Key();
                        mykeyval.ID = DB.ID;
                        mykeyval.Name = DB.Name;
                        mykeyval.LevelObject = AMODB;
                        // Because the key ends in the ID, the SortedList orders databases by ID
                        // rather than by display Name.
                        mylist.Add(amoServer.Name + "\\" + DB.ID, mykeyval);
                    }
                    return mylist;
                }
            }
            return null;
        }

        /// <summary>
        /// Each role node carries an AMO_Roles wrapper, set up with the role ID that SetAMORole
        /// looks up.
        /// </summary>
        public SortedList<string, AMO_Key> Roles()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                    foreach (Role role in amoServer.Roles)
                    {
                        AMO_Roles AMORole = new AMO_Roles();
                        // role.ID comes from the same Roles collection, so the Contains check in
                        // SetAMORole passes while the connection holds.
                        AMORole.SetAMORole(this, role.ID);
                        AMO_Key mykeyval = new AMO_Key();
                        mykeyval.ID = role.ID;
                        mykeyval.Name = role.Name;
                        mykeyval.LevelObject = AMORole;
                        mylist.Add(amoServer.Name + "\\" + role.ID, mykeyval);
                    }
                    return mylist;
                }
            }
            return null;
        }

        /// <summary>
        /// Each trace node carries an AMO_Traces wrapper, set up with the trace ID.
        /// </summary>
        public SortedList<string, AMO_Key> Traces()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                    foreach (Trace trac in amoServer.Traces)
                    {
                        AMO_Key mykeyval = new AMO_Key();
                        AMO_Traces AMOTrace = new AMO_Traces();
                        // As with roles, the ID comes from the live Traces collection, so
                        // SetAMOTrace finds it.
                        AMOTrace.SetAMOTrace(this, trac.ID);
                        mykeyval.ID = trac.ID;
                        mykeyval.Name = trac.Name;
                        mykeyval.LevelObject = AMOTrace;
                        mylist.Add(amoServer.Name + "\\" + trac.ID, mykeyval);
                    }
                    return mylist;
                }
            }
            return null;
        }

        public SortedList<string, AMO_Key> Assemblies()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                    foreach (Assembly asem in amoServer.Assemblies)
                    {
                        AMO_Key mykeyval = new AMO_Key();
                        mykeyval.ID = asem.ID;
                        mykeyval.Name = asem.Name;
                        // Unlike databases, roles and traces, an assembly entry gets the AMO
                        // Assembly object itself as LevelObject, not a wrapper.
                        mykeyval.LevelObject = asem;
                        mylist.Add(amoServer.Name + "\\" + asem.ID, mykeyval);
                    }
                    return mylist;
                }
            }
            return null;
        }

        public SortedList<string, AMO_Key> Users()
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();
                    AdomdDataReader adomddata = Getadomddata(DMV_Select + " " + DMV_SESSION_USER_NAME + " " + DMV_From + " " + DMV_SessionTable + " " + DMV_Where + " " + DMV_SESSION_ID + "<>'" + adomdcon.SessionID + "' " + DMV_And + " " + DMV_SESSION_ID + "<>'" + amoServer.SessionID + "'");
                    if (adomddata != null)
                    {

                        for (int i = 0; adomddata.Read(); i++)
                        {
                            if (mylist.ContainsKey(amoServer.Name + "\\" + adomddata.GetValue(0).ToString().Replace("\\", "/")) == false)
                            {
                                AMO_Key mykeyval = new AMO_Key();
                                mykeyval.ID = adomddata.GetValue(0).ToString().Replace("\\", "/");
                                mykeyval.Name = adomddata.GetValue(0).ToString().Replace("\\", "/");
                                mylist.Add(amoServer.Name + "\\" + adomddata.GetValue(0).ToString().Replace("\\", "/"), mykeyval);
                            }
                        }
                        adomddata.Close();
                    }
                    return mylist;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns one entry per session of the given user, excluding this object's own two
        /// sessions. The user name is compared exactly as given: single quotes are doubled for the
        /// query text, so a'b becomes a''b, and null is treated as empty text. Columns are read by
        /// position, so the order of the SELECT list must match the GetValue indexes below.
        /// </summary>
        public SortedList<string, AMO_Key> Sessions(string username)
        {
            if (amoServer != null)
            {
                if (amoServer.Connected == true)
                {
                    SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();
                    string command = DMV_Select + " " + DMV_Distinct + " "
                    + DMV_SESSION_CONNECTION_ID + ", "
                    + DMV_SESSION_STATUS + ", "
                    + DMV_SESSION_CURRENT_DATABASE + ", "
                    + DMV_SESSION_USED_MEMORY + ", "
                    + DMV_SESSION_START_TIME + ", "
                    + DMV_SESSION_LAST_COMMAND_START_TIME + ", "
                    + DMV_SESSION_LAST_COMMAND + ", "
                    + DMV_SESSION_ID + ", "
                    + DMV_SESSION_USER_NAME + ", "
                    + DMV_SESSION_SPID + " "
                    + DMV_From + " " + DMV_SessionTable + " "
                    + DMV_Where + " " + DMV_SESSION_ID + "<>'" + adomdcon.SessionID + "' "
                    + DMV_And + " " + DMV_SESSION_ID + "<>'" + amoServer.SessionID + "' "
                    + DMV_And + " " + DMV_SESSION_USER_NAME + " = '" + (username ?? string.Empty).Replace("'", "''") + "'";
                    AdomdDataReader adomddata = Getadomddata(command);
                    if (adomddata != null)
                    {
                        try
                        {
                            for (int i = 0; adomddata.Read(); i++)
                            {
                                AMO_Key mykeyval = new AMO_Key();
                                AMO_SessionData mysessionval = new AMO_SessionData();
                                mysessionval.SESSION_CONNECTION_ID = adomddata.GetValue(0).ToString();
                                // The casts take status and memory as int and the two times as
                                // DateTime; a value of another type throws, and the finally block
                                // still closes the reader.
                                mysessionval.SESSION_STATUS = (int)adomddata.GetValue(1);
                                // When column 2 is null, the field keeps its empty default.
                                if (adomddata.GetValue(2) != null)
                                    mysessionval.SESSION_CURRENT_DATABASE = adomddata.GetValue(2).ToString();
                                mysessionval.SESSION_USED_MEMORY = (int)adomddata.GetValue(3);
                                mysessionval.SESSION_START_TIME = (DateTime)adomddata.GetValue(4);
                                mysessionval.SESSION_LAST_COMMAND_START_TIME = (DateTime)adomddata.GetValue(5);
                                mysessionval.SESSION_LAST_COMMAND = adomddata.GetValue(6).ToString();
                                mysessionval.SESSION_ID = adomddata.GetValue(7).ToString();
                                mysessionval.SESSION_USER_NAME = adomddata.GetValue(8).ToString();
                                mysessionval.SESSION_SPID = adomddata.GetValue(9).ToString();
                                // Each row keeps the full query text that produced it.
                                mysessionval.Query = command;
                                mykeyval.ID = mysessionval.SESSION_CONNECTION_ID;
                                mykeyval.Name = mysessionval.SESSION_CONNECTION_ID;
                                mykeyval.LevelObject = mysessionval;
                                // Status 1 marks the entry active; any other status value marks it
                                // inactive.
                                if (mysessionval.SESSION_STATUS == 1)
                                {
                                    mykeyval.IsActive = true;
                                }
                                else
                                {
                                    mykeyval.IsActive = false;
                                }
                                // Keys are "server name\connection ID\session ID", so two sessions on
                                // one connection each keep their own row.
                                mylist.Add(amoServer.Name + "\\" + mysessionval.SESSION_CONNECTION_ID + "\\" + mysessionval.SESSION_ID, mykeyval);
                            }
                        }
                        finally
                        {
                            adomddata.Close();
                        }

                    }
                    return mylist;
                }
            }
            return null;
        }

        /// <summary>
        /// Appends key=value pairs in a fixed order, each ended by a semicolon. With integrated
        /// security on, ISType gives the value, or SSPI when it is empty, and the user ID and
        /// password are left out; with it off, both are added only when both are non-empty. For
        /// example, provider MSOLAP, IS true, PSI false and source SRV give Provider=MSOLAP;Data
        /// Source=SRV;Application Name=…;Workstation ID=…;Persist Security Info=False;Integrated
        /// Security=SSPI;
        /// </summary>
        private string ConnectionStringBuilder(String ProviderName, Boolean IS, Boolean PSI, string UserID, string UserPassword, string DataSource, string ISType, string ApplicationName, string HostName)
        {
            String ConnectionString = String.Empty;
            //Provider
            ConnectionString = Connection_Provider + ProviderName + ConnectionBreak;
            //DataSource
            ConnectionString += Connection_DataSource + DataSource + ConnectionBreak;
            //ApplicationName
            ConnectionString += Connection_ApplicationName + ApplicationName + ConnectionBreak;
            //WorkstationID
            ConnectionString += Connection_WorkstationID + HostName + ConnectionBreak;
            //PersistSecurityInfo
            if (PSI)
            {
                ConnectionString += "Persist Security Info=True" + ConnectionBreak;
            }
            else
            {
                ConnectionString += "Persist Security Info=False" + ConnectionBreak;
            }
            // Security
            if (IS)
            {
                if (ISType != string.Empty)
                {
                    ConnectionString += Connection_IntegratedSecurity + ISType + ConnectionBreak;
                }
                else
                {
                    ConnectionString += "Integrated Security=SSPI" + ConnectionBreak;
                }
            }
            else
            {
                if (UserID != string.Empty && UserPassword != string.Empty)
                {
                    ConnectionString += Connection_UserID + UserID + ConnectionBreak;
                    ConnectionString += Connection_Password + UserPassword + ConnectionBreak;
                }
            }
            return ConnectionString;
        }

        #endregion // AMO_Server functions
    }
    #endregion Server
    #region SessionData
    /// <summary>
    /// One session row, filled by Sessions and stored as an entry's LevelObject. -1 and empty text
    /// are the starting values before a row is read, and the two times stay at DateTime's default
    /// until set.
    /// </summary>
    public class AMO_SessionData
    {
        #region AMO_SessionData variables

        public string SESSION_ID = string.Empty;
        public string SESSION_USER_NAME = string.Empty;
        public string SESSION_CONNECTION_ID = string.Empty;
        public int SESSION_STATUS = -1;
        public string SESSION_CURRENT_DATABASE = string.Empty;
        public int SESSION_USED_MEMORY = -1;
        public DateTime SESSION_START_TIME;
        public DateTime SESSION_LAST_COMMAND_START_TIME;
        public string SESSION_LAST_COMMAND = string.Empty;
        /// <summary>
        /// Holds the DMV query text that produced this row.
        /// </summary>
        public string Query = string.Empty;
        public string SESSION_SPID = string.Empty;

        #endregion //AMO_SessionData variables

        #region AMO_SessionData
        #endregion //AMO_SessionData
    }
    #endregion SessionData
}
