/*
 * Holds one server trace found by ID through a connected AMO_Server and lists the events it
 * records. SetAMOTrace leaves amotrace unchanged if the server is null, disconnected or lacks the
 * ID. Events needs a trace to be set because it reads amotrace without a check; HasEvents returns
 * false when none is set.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using Microsoft.AnalysisServices;
namespace VALMEDEX
{
    #region AMO_Traces
    public class AMO_Traces
    {

        #region AMO_Traces variables
        public Microsoft.AnalysisServices.Trace amotrace = null;
        #endregion

        #region AMO_Traces functions
        public void SetAMOTrace(AMO_Server Server, string TraceID)
        {
            if (Server != null)
            {
                if (Server.Isconnected())
                {
                    if (Server.amoserver().Traces.Contains(TraceID))
                    {
                        amotrace = Server.amoserver().Traces.Find(TraceID);
                    }
                }
            }
        }

        public bool HasEvents()
        {
            if (amotrace != null)
            {
                if (amotrace.Events.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// The event ID serves as the entry's ID, its Name and the key suffix; for example, event
        /// 10 in trace "T1" gives key T1\10. A repeated event ID would make Add throw.
        /// </summary>
        public SortedList<string, AMO_Key> Events()
        {
            SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

            foreach (TraceEvent evnt in amotrace.Events)
            {
                AMO_Key mykeyval = new AMO_Key();
                mykeyval.ID = evnt.EventID.ToString();
                mykeyval.Name = evnt.EventID.ToString();
                mylist.Add(amotrace.Name + "\\" + evnt.EventID.ToString(), mykeyval);
            }
            return mylist;

        }
        #endregion
    }
    #endregion
}
