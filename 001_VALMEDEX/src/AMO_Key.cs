/*
 * Plain node record: ID, display name, optional attached object, an active flag that defaults to
 * true, and an icon file name.
 */
namespace VALMEDEX
{
    #region AMO_Key
    public class AMO_Key
    {

        #region AMO_Key variables
        public string ID;
        public string Name;
        public object LevelObject;
        public bool IsActive = true;
        public string IconName = "Folder.ico";
        #endregion

        #region AMO_Key functions
        #endregion
    }
    #endregion
}
