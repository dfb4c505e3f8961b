/*
 * Wraps one Analysis Services database found on a connected AMO_Server and reports its child
 * collections, both as yes/no checks and as sorted key lists. SetAMODatabase must run first: it
 * stores the server and looks the database up by ID. Every other member reads the stored amodb
 * field and returns false or null while it is unset. The list methods key each entry as the
 * database name, a backslash and the child's ID, and keep that ID and a display name in an
 * AMO_Key. The AMO_Database_* wrappers reach the database and its server through amodatabase and
 * AMOServer.
 */
using System;
using System.Collections.Generic;


namespace VALMEDEX
{
    public class AMO_Database
    {
        /// <summary>
        /// Stays null until a lookup succeeds; a later lookup that finds nothing leaves the
        /// previously found database in place.
        /// </summary>
        private Microsoft.AnalysisServices.Database amodb = null;
        /// <summary>
        /// Assigned whenever SetAMODatabase receives a connected server, even when the database ID
        /// is then not found.
        /// </summary>
        private AMO_Server lServer = null;


        /// <summary>
        /// Does nothing when Server is null or not connected. When the ID is missing, lServer is
        /// still replaced but amodb keeps whatever it held before.
        /// </summary>
        public void SetAMODatabase(AMO_Server Server, string DatabaseID)
        {
            if (!(Server == null || !Server.Isconnected()))
            {
                lServer = Server;
                // The Contains check gates the Find call, so an unknown DatabaseID leaves amodb
                // unchanged rather than overwriting it.
                if (Server.amoserver().Databases.Contains(DatabaseID))
                {
                    amodb = Server.amoserver().Databases.Find(DatabaseID);
                }
            }
        }

        /// <summary>
        /// Tests the connection at call time, so this returns null once the server has disconnected
        /// even though amodb is still set; the wrappers take that null as a reason to skip their
        /// lookup.
        /// </summary>
        public AMO_Server AMOServer()
        {
            if (!(lServer == null || !lServer.Isconnected()))
            {
                return lServer;
            }
            return null;
        }

        /// <summary>
        /// Returns null until SetAMODatabase has found a database. The AMO_Database_* wrappers
        /// check for that before they look an object up in it.
        /// </summary>
        public Microsoft.AnalysisServices.Database amodatabase()
        {
            if (amodb != null)
            {
                return amodb;
            }
            return null;
        }

        /// <summary>
        /// Each Has* method returns false both when no database is selected and when the collection
        /// is empty, so a false result does not tell which case applies.
        /// </summary>
        public bool HasAccounts()
        {
            if (amodb != null)
            {
                if (amodb.Accounts.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasAssemblies()
        {
            if (amodb != null)
            {
                if (amodb.Assemblies.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasCubes()
        {
            if (amodb != null)
            {
                if (amodb.Cubes.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasDatabasePermissions()
        {
            if (amodb != null)
            {
                if (amodb.DatabasePermissions.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasDataSources()
        {
            if (amodb != null)
            {
                if (amodb.DataSources.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasDataSourceViews()
        {
            if (amodb != null)
            {
                if (amodb.DataSourceViews.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasDimensions()
        {
            if (amodb != null)
            {
                if (amodb.Dimensions.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasMiningStructures()
        {
            if (amodb != null)
            {
                if (amodb.MiningStructures.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasRoles()
        {
            if (amodb != null)
            {
                if (amodb.Roles.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasTranslations()
        {
            if (amodb != null)
            {
                if (amodb.Translations.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Example: in a database named Sales, a role with ID R1 is stored under key Sales\R1 with
        /// that ID and its Name. All keys share the database prefix, so the list is ordered by ID
        /// under the default string comparer, not by collection order. SortedList.Add throws
        /// ArgumentException if a key repeats.
        /// </summary>
        public SortedList<string, AMO_Key> Roles()
        {
            if (amodb != null)
            {
                // A new list is built on every call, so changes a caller makes to it do not touch
                // amodb.
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Role amoRole in amodb.Roles)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoRole.ID;
                    _Key.Name = amoRole.Name;
                    _List.Add(amodb.Name + "\\" + amoRole.ID, _Key);
                }
                return _List;
            }
            // Null, not an empty list, signals that no database is selected; every list method in
            // this class follows that rule.
            return null;
        }

        /// <summary>
        /// AccountType fills the key, the ID and the Name alike. Two accounts with the same
        /// AccountType therefore produce the same key, which Add rejects with an ArgumentException.
        /// </summary>
        public SortedList<string, AMO_Key> Accounts()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Account amoAccount in amodb.Accounts)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoAccount.AccountType;
                    _Key.Name = amoAccount.AccountType;
                    _List.Add(amodb.Name + "\\" + amoAccount.AccountType, _Key);
                }
                return _List;
            }
            return null;
        }

        public SortedList<string, AMO_Key> Assemblies()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Assembly amoAssembly in amodb.Assemblies)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoAssembly.ID;
                    _Key.Name = amoAssembly.Name;
                    _List.Add(amodb.Name + "\\" + amoAssembly.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        public SortedList<string, AMO_Key> Cubes()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Cube amoCube in amodb.Cubes)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoCube.ID;
                    _Key.Name = amoCube.Name;
                    _List.Add(amodb.Name + "\\" + amoCube.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        public SortedList<string, AMO_Key> DataSources()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.DataSource amoDataSource in amodb.DataSources)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoDataSource.ID;
                    _Key.Name = amoDataSource.Name;
                    _List.Add(amodb.Name + "\\" + amoDataSource.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        /// <summary>
        /// Pairs with HasDataSourceViews and uses the same database-name, backslash, ID key form.
        /// </summary>
        public SortedList<string, AMO_Key> DataSourceviews()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.DataSourceView amoDataSourceView in amodb.DataSourceViews)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoDataSourceView.ID;
                    _Key.Name = amoDataSourceView.Name;
                    _List.Add(amodb.Name + "\\" + amoDataSourceView.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        public SortedList<string, AMO_Key> DatabasePermissions()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.DatabasePermission amoDatabasePermission in amodb.DatabasePermissions)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoDatabasePermission.ID;
                    _Key.Name = amoDatabasePermission.Name;
                    _List.Add(amodb.Name + "\\" + amoDatabasePermission.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        /// <summary>
        /// Reads only amodb.Dimensions, the database-level dimensions that HasDimensions also
        /// counts.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseDimensions()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Dimension amoDimension in amodb.Dimensions)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoDimension.ID;
                    _Key.Name = amoDimension.Name;
                    _List.Add(amodb.Name + "\\" + amoDimension.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        public SortedList<string, AMO_Key> DatabaseMiningStructures()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.MiningStructure amoMiningStructure in amodb.MiningStructures)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoMiningStructure.ID;
                    _Key.Name = amoMiningStructure.Name;
                    _List.Add(amodb.Name + "\\" + amoMiningStructure.ID, _Key);
                }
                return _List;
            }
            return null;
        }

        /// <summary>
        /// Translations are keyed by language instead of ID: the Language value becomes decimal
        /// text, so 1036 gives ID "1036" and key Sales\1036 in a database named Sales, and the
        /// Caption becomes the Name.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseTranslations()
        {
            if (amodb != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.Translation amoTranslation in amodb.Translations)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoTranslation.Language.ToString();
                    _Key.Name = amoTranslation.Caption;
                    _List.Add(amodb.Name + "\\" + amoTranslation.Language.ToString(), _Key);
                }
                return _List;
            }
            return null;
        }

    }
}
