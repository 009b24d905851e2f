using Welravia.Library.Utils;
using System;
using System.Linq;

namespace Welravia.Library.Entities
{
    [Serializable]
    public class CEntityBase : IEntity
    {
        /// <summary>
        /// Serialize a serializable entity to string.
        /// </summary>
        public static string Serialize<itemType>(itemType item)
        {
            return CLibraryUtils.Serialize<itemType>(item);
        }

        public static itemType Deserialize<itemType>(string str)
        {
            return (itemType)CLibraryUtils.Deserialize<itemType>(str);
        }


        #region Entity Specifics
        /// <summary>
        /// This is a virtual method, everyobject is expected to override it. This method is expected to return the table's column name.
        /// </summary>
        public virtual String GetColumnName(Int32 colID)
        {
            throw new Exception("Enum value " + colID.ToString() + " not found in entity : CEntityBase");
        }
        #endregion Entity Spcifics

        #region Archieve Mode
        /// <summary>
        /// Returns the selected archive mode.
        /// </summary>
        public virtual enArchiveMode ArchiveMode()
        {
            return enArchiveMode.ChangeListing;
        }
        #endregion Archive Mode



        #region Common SQL
        /// <summary>
        /// The default select from for any child entity.
        /// </summary>
        public virtual String DBSelectFrom
        {
            get
            {
                return "";
            }
        }

        public static String DBSelectFromDirect
        {
            get
            {
                return "";
            }
        }
        #endregion Common SQL
    }
}
