using System;


namespace VALMEDEX
{
    /// <summary>
    /// Finds one cube of an AMO_Database by ID.
    /// </summary>
    public class AMO_Database_Cube
    {
        private Microsoft.AnalysisServices.Cube amocube = null;

        /// <summary>
        /// The cube is set only while the database's server is connected and the ID exists.
        /// Otherwise any earlier cube stays in place.
        /// </summary>
        public void SetAMODatabaseCube(AMO_Database Datebase, string CubeID)
        {
            if (Datebase != null)
            {
                AMO_Server _Server = Datebase.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Datebase.amodatabase() != null && Datebase.amodatabase().Cubes.Contains(CubeID))
                    {
                        amocube = Datebase.amodatabase().Cubes.Find(CubeID);
                    }
                }
            }
        }
    }
}
