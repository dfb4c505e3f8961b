/*
 * Holds one server role found by ID through a connected AMO_Server and lists its members.
 * SetAMORole must succeed before Members is called; it leaves amorole unchanged when the server is
 * null, disconnected or lacks the ID. HasMembers returns false both when no role is set and when
 * the member list is empty.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using Microsoft.AnalysisServices;
using Microsoft.AnalysisServices.AdomdClient;
namespace VALMEDEX
{
    #region AMO_Roles
    public class AMO_Roles
    {

        #region AMO_Roles variables
        public Microsoft.AnalysisServices.Role amorole = null;
        #endregion

        #region AMO_Roles functions
        public void SetAMORole(AMO_Server Server, string RoleID)
        {
            if (Server != null)
            {
                if (Server.Isconnected())
                {
                    if (Server.amoserver().Roles.Contains(RoleID))
                    {
                        amorole = Server.amoserver().Roles.Find(RoleID);
                    }
                }
            }
        }

        public bool HasMembers()
        {
            if (amorole != null)
            {
                if (amorole.Members.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Reads amorole without a null check, so a role must have been found first. Keys join the
        /// role Name and the member Sid, and the Sid is also the entry's ID.
        /// </summary>
        public SortedList<string, AMO_Key> Members()
        {
            SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

            foreach (RoleMember mem in amorole.Members)
            {
                AMO_Key mykeyval = new AMO_Key();
                mykeyval.ID = mem.Sid;
                mykeyval.Name = mem.Name;
                mylist.Add(amorole.Name + "\\" + mem.Sid, mykeyval);
            }
            return mylist;

        }

        #endregion
    }
    #endregion
}
