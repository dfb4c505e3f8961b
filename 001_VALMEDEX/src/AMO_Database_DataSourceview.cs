using System;


namespace VALMEDEX
{
    /// <summary>
    /// Finds one data source view of an AMO_Database by ID.
    /// </summary>
    public class AMO_Database_DataSourceview
    {
        private Microsoft.AnalysisServices.DataSourceView amodatasourceview = null;

        public Microsoft.AnalysisServices.DataSourceView adodbdatasourceview()
        {
            if (amodatasourceview != null)
            {
                return amodatasourceview;
            }
            return null;
        }

        /// <summary>
        /// The ID is matched against DataSourceViews. Nothing changes unless the server is
        /// connected and the view exists.
        /// </summary>
        public void SetAMODatabaseDataSourceView(AMO_Database Datebase, string DataSourceID)
        {
            if (Datebase != null)
            {
                AMO_Server _Server = Datebase.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Datebase.amodatabase() != null && Datebase.amodatabase().DataSourceViews.Contains(DataSourceID))
                    {
                        amodatasourceview = Datebase.amodatabase().DataSourceViews.Find(DataSourceID);
                    }
                }
            }
        }
    }
}
