using System;


namespace VALMEDEX
{
    /// <summary>
    /// Finds one database permission by ID.
    /// </summary>
    public class AMO_Database_DatabasePermission
    {
        private Microsoft.AnalysisServices.DatabasePermission amodatabasepermission = null;

        /// <summary>
        /// Returns null until SetAMODataSourcePermission has found a permission.
        /// </summary>
        public Microsoft.AnalysisServices.DatabasePermission adodbdatasourceview()
        {
            if (amodatabasepermission != null)
            {
                return amodatabasepermission;
            }
            return null;
        }

        /// <summary>
        /// The ID is matched against DatabasePermissions, despite the parameter's name. The field
        /// changes only on a connected server with a matching ID.
        /// </summary>
        public void SetAMODataSourcePermission(AMO_Database Datebase, string DataSourceID)
        {
            if (Datebase != null)
            {
                AMO_Server _Server = Datebase.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Datebase.amodatabase() != null && Datebase.amodatabase().DatabasePermissions.Contains(DataSourceID))
                    {
                        amodatabasepermission = Datebase.amodatabase().DatabasePermissions.Find(DataSourceID);
                    }
                }
            }
        }
    }
}
