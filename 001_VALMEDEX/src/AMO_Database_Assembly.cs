/*
 * Looks up one assembly by ID in the database held by an AMO_Database and stores it in a private
 * field. The lookup runs only when the database's server is connected, the database object exists
 * and it holds that ID; otherwise the field keeps whatever value it had.
 */
using System;
using System.Linq;
using Microsoft.AnalysisServices;

namespace VALMEDEX
{
    #region AMO_Database_Assembly
    public class AMO_Database_Assembly
    {

        #region AMO_Database_Assembly variables
        private Microsoft.AnalysisServices.Assembly amoassembly = null;
        #endregion

        #region AMO_Database_Assembly functions

        public void SetAMODatabaseAssembly(AMO_Database Database, string AssemblyID)
        {
            if (Database != null)
            {
                AMO_Server DBServer = Database.AMOServer();
                if (DBServer != null && DBServer.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().Assemblies.Contains(AssemblyID))
                    {
                        amoassembly = Database.amodatabase().Assemblies.Find(AssemblyID);
                    }
                }
            }
        }
        #endregion
    }
    #endregion
}
