/*
 * Groups an exception with where it occurred, a type classification, user details and any extra
 * data object. Every property stays null or default until assigned.
 */
using System;

namespace Welravia.Library.Entities
{
    public class CException
    {
        #region Properties
        public Exception Error
        {
            get;
            set;
        }

        public String Location
        {
            get; set;
        }

        public enExceptionType Type
        {
            get; set;
        }

        public String UserDetails
        {
            get; set;
        }

        public object OtherData
        {
            get; set;
        }
        #endregion Properties

    }

}
