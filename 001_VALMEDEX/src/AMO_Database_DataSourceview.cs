/*
 * Holds one data source view looked up by ID in a database chosen through AMO_Database and returns
 * it through amodbdatasourceview, which gives null until SetAMODatabaseDataSourceView succeeds.
 * The lookup runs only while the database's server is connected and the ID is in DataSourceViews;
 * otherwise the previous view stays.
 */
using System;


namespace VALMEDEX
{
    public class AMO_Database_DataSourceview
    {
        private Microsoft.AnalysisServices.DataSourceView amodatasourceview = null;

        public Microsoft.AnalysisServices.DataSourceView amodbdatasourceview()
        {
            if (amodatasourceview != null)
            {
                return amodatasourceview;
            }
            return null;
        }

        public void SetAMODatabaseDataSourceView(AMO_Database Database, string DataSourceViewID)
        {
            if (Database != null)
            {
                AMO_Server _Server = Database.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().DataSourceViews.Contains(DataSourceViewID))
                    {
                        amodatasourceview = Database.amodatabase().DataSourceViews.Find(DataSourceViewID);
                    }
                }
            }
        }
    }
}
