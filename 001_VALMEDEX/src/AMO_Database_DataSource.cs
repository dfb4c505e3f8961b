/*
 * Selects one data source from a database chosen through AMO_Database and reports its
 * DataSourcePermissions. SetAMODatabaseDataSource must succeed first. amodbdatasource,
 * HasDataSourcePermissions and DataSourcePermissions all read the field it sets, returning null or
 * false until then.
 */
using System;
using System.Collections.Generic;


namespace VALMEDEX
{
    public class AMO_Database_DataSource
    {
        private Microsoft.AnalysisServices.DataSource amodatasource = null;

        public Microsoft.AnalysisServices.DataSource amodbdatasource()
        {
            if (amodatasource != null)
            {
                return amodatasource;
            }
            return null;
        }

        /// <summary>
        /// The field changes only when the database's server is still connected and DataSourceID is
        /// present in DataSources; a call that fails these checks keeps the previously found data
        /// source.
        /// </summary>
        public void SetAMODatabaseDataSource(AMO_Database Database, string DataSourceID)
        {
            if (Database != null)
            {
                AMO_Server _Server = Database.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().DataSources.Contains(DataSourceID))
                    {
                        amodatasource = Database.amodatabase().DataSources.Find(DataSourceID);
                    }
                }
            }
        }

        /// <summary>
        /// False covers both cases, no data source selected and a data source with no permissions.
        /// </summary>
        public bool HasDataSourcePermissions()
        {
            if (amodatasource != null)
            {
                if (amodatasource.DataSourcePermissions.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Lists the DataSourcePermissions of the selected data source. It returns null when no
        /// data source is set.
        /// </summary>
        public SortedList<string, AMO_Key> DataSourcePermissions()
        {
            if (amodatasource != null)
            {
                SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
                foreach (Microsoft.AnalysisServices.DataSourcePermission amoDataSourcePermission in amodatasource.DataSourcePermissions)
                {
                    AMO_Key _Key = new AMO_Key();
                    _Key.ID = amoDataSourcePermission.ID;
                    _Key.Name = amoDataSourcePermission.Name;
                    // The prefix is the data source's Name, not the database name: permission ID P
                    // on a data source named S gives key S\P. A repeated key makes Add throw
                    // ArgumentException.
                    _List.Add(amodatasource.Name + "\\" + amoDataSourcePermission.ID, _Key);
                }
                return _List;
            }
            return null;
        }

    }
}
