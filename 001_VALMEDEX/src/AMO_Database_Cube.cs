/*
 * Looks up one cube by ID in a database chosen through AMO_Database and keeps it in a private
 * field; the lookup runs only while that database's server is connected and the ID exists in
 * Cubes.
 */
using System;


namespace VALMEDEX
{
    public class AMO_Database_Cube
    {
        private Microsoft.AnalysisServices.Cube amocube = null;

        public void SetAMODatabaseCube(AMO_Database Database, string CubeID)
        {
            if (Database != null)
            {
                AMO_Server _Server = Database.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().Cubes.Contains(CubeID))
                    {
                        amocube = Database.amodatabase().Cubes.Find(CubeID);
                    }
                }
            }
        }
    }
}
