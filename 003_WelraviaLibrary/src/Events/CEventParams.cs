using Welravia.Library.Entities;
using Welravia.Library.Utils;
using System;

namespace Welravia.Library.Events
{
    public class CEventParams
    {
        #region Properties

        /// <summary>
        /// The event id.
        /// </summary>
        public Int32 EventID
        {
            get;set;
        }

        public Int32 EventStatusID
        {
            get;set;
        }

        /// <summary>
        /// Should contain jus the message that would be appended to the event entity. Do not send entire object.
        /// </summary>
        public String Message
        {
            get;set;
        }
        #endregion Properties
    }
}
