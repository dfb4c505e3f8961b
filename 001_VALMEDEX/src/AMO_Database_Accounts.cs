/*
 * Selects one account from a database already chosen through AMO_Database and lists that account's
 * aliases. SetAMODatabaseAccount must run first. HasAliases and Aliases read the account it
 * stores, and AMODatabase returns the AMO_Database it was given.
 */
using System;
using System.Collections.Generic;


namespace VALMEDEX
{
    public class AMO_Database_Accounts
    {
        private AMO_Database lDatabase = null;
        private Microsoft.AnalysisServices.Account amoaccount = null;

        public AMO_Database AMODatabase()
        {
            if (lDatabase != null)
            {
                return lDatabase;
            }
            return null;
        }

        public Microsoft.AnalysisServices.Account amodbaccount()
        {
            if (amoaccount != null)
            {
                return amoaccount;
            }
            return null;
        }

        /// <summary>
        /// The ID is matched against the database's Accounts collection. lDatabase is stored
        /// whenever Database is non-null, but amoaccount changes only when the server is still
        /// connected and the ID is found; otherwise it keeps its previous value.
        /// </summary>
        public void SetAMODatabaseAccount(AMO_Database Database, string AccountID)
        {
            if (Database != null)
            {
                lDatabase = Database;
                AMO_Server _Server = Database.AMOServer();
                if (_Server != null && _Server.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().Accounts.Contains(AccountID))
                    {
                        amoaccount = Database.amodatabase().Accounts.Find(AccountID);
                    }
                }
            }
        }

        public bool HasAliases()
        {
            if (amoaccount != null)
            {
                if (amoaccount.Aliases.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Each alias string serves as both ID and Name and is keyed as the account type, a
        /// backslash and the alias, so type T with alias A gives key T\A. It relies on
        /// SetAMODatabaseAccount having found an account first.
        /// </summary>
        public SortedList<string, AMO_Key> Aliases()
        {
            SortedList<string, AMO_Key> _List = new SortedList<string, AMO_Key>();
            foreach (string amoAlias in amoaccount.Aliases)
            {
                AMO_Key _Key = new AMO_Key();
                _Key.ID = amoAlias;
                _Key.Name = amoAlias;
                _List.Add(amoaccount.AccountType + "\\" + amoAlias, _Key);
            }
            return _List;
        }

    }
}
