/*
 * A serializable pair of an entity array and an item count. It starts as a null array and a zero
 * count, and the count is set independently of the array.
 */
using System;

namespace Welravia.Library.Entities
{
    [Serializable]
    public class CEntityArrayReturn
    {
        #region Properties

        public CEntityBase[] EntityArray
        {
            get;set;
        }

        public Int32 NumItems
        {
            get; set;
        }
        #endregion Properties

        #region Constructor

        public CEntityArrayReturn()
        {
            EntityArray = null;
            NumItems = 0;
        }

        #endregion Constructors
    }
}
