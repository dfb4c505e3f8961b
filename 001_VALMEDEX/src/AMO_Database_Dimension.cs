/*
 * Holds one Analysis Services dimension found through its AMO_Database and turns its attributes,
 * permissions, hierarchies, relationships and translations into sorted AMO_Key lists.
 * SetAMODatabaseDimension must run first, because every other method reads the stored dimension.
 * Each Has method is a plain count check, so a caller can decide whether a node has children
 * before fetching its list. Each list method builds a fresh SortedList whose keys join the
 * dimension Name, a backslash and the child's ID, or the language number for translations.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using Microsoft.AnalysisServices;

namespace VALMEDEX
{
    #region AMO_Database_Dimension
    /// <summary>
    /// Wraps one dimension of a database so a tree view can ask what it holds; every query returns
    /// false or null until SetAMODatabaseDimension has found the dimension.
    /// </summary>
    public class AMO_Database_Dimension
    {

        #region AMO_Database_Dimension variables
        /// <summary>
        /// Null until SetAMODatabaseDimension finds a dimension; every Has method and list method
        /// checks it first.
        /// </summary>
        private Microsoft.AnalysisServices.Dimension amodimension = null;
        #endregion

        #region AMO_Database_Dimension functions

        /// <summary>
        /// Leaves amodimension unchanged when the database is null, its server is missing or
        /// disconnected, or the ID is absent, so a failed call after a good one still points at the
        /// earlier dimension.
        /// </summary>
        public void SetAMODatabaseDimension(AMO_Database Database, string DimensionID)
        {
            if (Database != null)
            {
                AMO_Server DBServer = Database.AMOServer();
                if (DBServer != null && DBServer.Isconnected())
                {
                    if (Database.amodatabase() != null && Database.amodatabase().Dimensions.Contains(DimensionID))
                    {
                        amodimension = Database.amodatabase().Dimensions.Find(DimensionID);
                    }
                }
            }
        }

        /// <summary>
        /// Returns false both when no dimension was found and when it has no attributes; the four
        /// Has methods below follow the same pattern for their own collections.
        /// </summary>
        public bool HasAttributes()
        {
            if (amodimension != null)
            {
                if (amodimension.Attributes.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasDimensionPermissions()
        {
            if (amodimension != null)
            {
                if (amodimension.DimensionPermissions.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasHierarchies()
        {
            if (amodimension != null)
            {
                if (amodimension.Hierarchies.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasRelationships()
        {
            if (amodimension != null)
            {
                if (amodimension.Relationships.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool HasTranslations()
        {
            if (amodimension != null)
            {
                if (amodimension.Translations.Count > 0)
                {
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Returns null when no dimension was found and an empty list when it has no attributes, so
        /// callers must tell these apart. For example, dimension "Date" with attribute ID "Year"
        /// gives the key Date\Year; Add throws on a repeated key.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseDimensionAttributes()
        {
            if (amodimension != null)
            {
                SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                foreach (DimensionAttribute attr in amodimension.Attributes)
                {
                    AMO_Key mykeyval = new AMO_Key();
                    mykeyval.ID = attr.ID;
                    mykeyval.Name = attr.Name;
                    mylist.Add(amodimension.Name + "\\" + attr.ID, mykeyval);
                }
                return mylist;
            }
            return null;
        }

        /// <summary>
        /// Built like DatabaseDimensionAttributes: the permission ID is both the entry ID and the
        /// key suffix, and the permission Name is the display name.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseDimensionPermissions()
        {
            if (amodimension != null)
            {
                SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                foreach (DimensionPermission perm in amodimension.DimensionPermissions)
                {
                    AMO_Key mykeyval = new AMO_Key();
                    mykeyval.ID = perm.ID;
                    mykeyval.Name = perm.Name;
                    mylist.Add(amodimension.Name + "\\" + perm.ID, mykeyval);
                }
                return mylist;
            }
            return null;
        }

        /// <summary>
        /// Same shape as the attribute list, keyed by dimension Name and hierarchy ID.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseDimensionHierarchies()
        {
            if (amodimension != null)
            {
                SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                foreach (Hierarchy hier in amodimension.Hierarchies)
                {
                    AMO_Key mykeyval = new AMO_Key();
                    mykeyval.ID = hier.ID;
                    mykeyval.Name = hier.Name;
                    mylist.Add(amodimension.Name + "\\" + hier.ID, mykeyval);
                }
                return mylist;
            }
            return null;
        }

        public SortedList<string, AMO_Key> DatabaseDimensionRelationships()
        {
            if (amodimension != null)
            {
                SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                foreach (Relationship rel in amodimension.Relationships)
                {
                    AMO_Key mykeyval = new AMO_Key();
                    mykeyval.ID = rel.ID;
                    mykeyval.Name = rel.Name;
                    mylist.Add(amodimension.Name + "\\" + rel.ID, mykeyval);
                }
                return mylist;
            }
            return null;
        }

        /// <summary>
        /// Translations are identified by their Language number, converted to text for both the ID
        /// and the key suffix, while the Caption becomes the display name; for example, Language
        /// 1033 on dimension "Date" yields the key Date\1033.
        /// </summary>
        public SortedList<string, AMO_Key> DatabaseDimensionTranslations()
        {
            if (amodimension != null)
            {
                SortedList<string, AMO_Key> mylist = new SortedList<string, AMO_Key>();

                foreach (Translation trans in amodimension.Translations)
                {
                    AMO_Key mykeyval = new AMO_Key();
                    mykeyval.ID = trans.Language.ToString();
                    mykeyval.Name = trans.Caption;
                    mylist.Add(amodimension.Name + "\\" + trans.Language.ToString(), mykeyval);
                }
                return mylist;
            }
            return null;
        }

        #endregion
    }
    #endregion
}
