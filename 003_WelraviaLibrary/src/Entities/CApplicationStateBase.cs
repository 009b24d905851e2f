/*
 * Carries per-request context values (user, foreign record id and type, module and URL), with
 * CurrentDate stamped at construction.
 */
using Welravia.Library.Utils;
using System;

namespace Welravia.Library.Entities
{
    public class CApplicationStateBase
    {
        #region Properties
        public Int32 UserID { get; set; }
        public Int64 ForeignID { get; set; }
        public Int32 ForeignTypeID { get; set; }
        public Int32 ModuleID { get; set; }
        public String URL { get; set; }
        public DateTime CurrentDate { get; set; }


        #endregion PRoperties

        #region Constructor

        public CApplicationStateBase()
        {
            // This is local time, not UTC, taken once when the object is built; it does not
            // advance afterwards.
            CurrentDate = DateTime.Now;
        }

        #endregion Constructor

    }
}
