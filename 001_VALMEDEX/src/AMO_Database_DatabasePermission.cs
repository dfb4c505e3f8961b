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
        /// Returns null until SetAMODatabasePermission has found a permission.
        /// </summary>
        public Microsoft.AnalysisServices.DatabasePermission amodbdatabasepermission()
        {
            if (amodatabasepermission != null)
            {
                return amodatabasepermission;
            }
            return null;
        }

        /// <summary>
        /// The ID is matched against DatabasePermissions. The field changes only on a connected
        /// server with a matching ID.
        /// </summary>
        public void SetAMODatabasePermission(AMO_Database Database, string DatabasePermissionID)
        {
            if (Database != null)
            {
                AMO_Server _Server = Database.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().DatabasePermissions.Contains(DatabasePermissionID))
                    {
                        amodatabasepermission = Database.amodatabase().DatabasePermissions.Find(DatabasePermissionID);
                    }
                }
            }
        }
    }
}
