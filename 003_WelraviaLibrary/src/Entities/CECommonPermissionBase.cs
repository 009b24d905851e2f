/*
 * Bundles five permission flags. The parameterless constructor leaves them all false, and the
 * other constructor sets every flag to the one given value.
 */
using System;

namespace Welravia.Library.Entities
{
    public class CECommonPermissionBase
    {
        public Boolean CanAdd;
        public Boolean CanView;
        public Boolean CanAdmin;
        public Boolean CanEdit;
        public Boolean CanDelete;

        public CECommonPermissionBase()
        {

        }

        public CECommonPermissionBase(Boolean def)
        {
            CanAdd = def;
            CanView = def;
            CanAdmin = def;
            CanEdit = def;
            CanDelete = def;
        }
    }
}
