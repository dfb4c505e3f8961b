/*
 * Walks one server through the VALMEDEX classes and writes one console line per list: the server's
 * name and info, then for every database its own lists, the lists of each of its dimensions, and
 * those of its first account and first data source. It ends with the server's role members, trace
 * events, assemblies and each user's sessions. Every list is a SortedList keyed by string, and
 * Print shows only the Name of each value, in key order.
 */
using System;
using System.Collections.Generic;
using VALMEDEX;

namespace VALMEDEX.Example
{
    /// <summary>
    /// Connects to the server named on the command line (default ".") and prints what the library
    /// lists.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            AMO_Server server = new AMO_Server();
            server.AMOConnection(args.Length > 0 ? args[0] : ".");
            Console.WriteLine(server.ServerName() + ": " + server.ServerInfo());

            foreach (AMO_Key db in server.DataBases().Values)
            {
                // Each database key carries its object in LevelObject; the cast throws
                // InvalidCastException if that object is of another type.
                AMO_Database amodb = (AMO_Database)db.LevelObject;
                Console.WriteLine("Database " + db.Name);
                Print("Accounts", amodb.Accounts());
                Print("Assemblies", amodb.Assemblies());
                Print("Cubes", amodb.Cubes());
                Print("Database Permissions", amodb.DatabasePermissions());
                Print("DataSources", amodb.DataSources());
                Print("DataSourceViews", amodb.DataSourceviews());
                Print("Dimensions", amodb.DatabaseDimensions());
                Print("Mining Structures", amodb.DatabaseMiningStructures());
                Print("Roles", amodb.Roles());
                Print("Translations", amodb.DatabaseTranslations());

                foreach (AMO_Key dim in amodb.DatabaseDimensions().Values)
                {
                    // A new wrapper for each dimension, bound by SetAMODatabaseDimension to the
                    // database and the key's ID before any of its lists is read.
                    AMO_Database_Dimension dimension = new AMO_Database_Dimension();
                    dimension.SetAMODatabaseDimension(amodb, dim.ID);
                    Print("Dimension " + dim.Name + " Atributes", dimension.DatabaseDimensionAttributes());
                    Print("Dimension " + dim.Name + " Hierarchies", dimension.DatabaseDimensionHierarchies());
                    Print("Dimension " + dim.Name + " Permissions", dimension.DatabaseDimensionPermissions());
                    Print("Dimension " + dim.Name + " Relationships", dimension.DatabaseDimensionRelationships());
                    Print("Dimension " + dim.Name + " Translations", dimension.DatabaseDimensionTranslations());
                }
                // The break limits this loop to the first account's aliases; a database with no
                // accounts prints nothing here.
                foreach (AMO_Key acc in amodb.Accounts().Values)
                {
                    AMO_Database_Accounts account = new AMO_Database_Accounts();
                    account.SetAMODatabaseAccount(amodb, acc.ID);
                    Print("Account " + acc.Name + " Aliases", account.Aliases());
                    break;
                }
                // As with accounts, only the first data source's permissions are printed.
                foreach (AMO_Key ds in amodb.DataSources().Values)
                {
                    AMO_Database_DataSource datasource = new AMO_Database_DataSource();
                    datasource.SetAMODatabaseDataSource(amodb, ds.ID);
                    Print("DataSource " + ds.Name + " Permissions", datasource.DataSourcePermissions());
                    break;
                }
            }
            foreach (AMO_Key role in server.Roles().Values)
            {
                Print("Role " + role.Name + " Members", ((AMO_Roles)role.LevelObject).Members());
            }
            foreach (AMO_Key trace in server.Traces().Values)
            {
                Print("Trace " + trace.Name + " Events", ((AMO_Traces)trace.LevelObject).Events());
            }
            Print("Assemblies", server.Assemblies());
            foreach (AMO_Key user in server.Users().Values)
            {
                Print("User " + user.Name + " Sessions", server.Sessions(user.Name.Replace("/", "\\")));
            }
        }

        private static void Print(string title, SortedList<string, AMO_Key> list)
        {
            // Names are joined with ", " in the list's key order; an empty list leaves only the
            // title and colon, as in "  Roles: ".
            Console.WriteLine("  " + title + ": " + string.Join(", ", new List<AMO_Key>(list.Values).ConvertAll(k => k.Name)));
        }
    }
}
