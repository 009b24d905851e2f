using System;

namespace Welravia.Library.Attributes
{
    public enum enAttributeFieldType
    {
        InternalHidden
    }

    /// <summary>
    /// Ties an entity property to its database field and the clause that selects it.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class CAttributeFieldSetting : Attribute
    {
        public CAttributeFieldSetting(enAttributeFieldType fieldType, String dbFieldName, String dbSelectClause)
        {
            FieldType = fieldType;
            DBFieldName = dbFieldName;
            DBSelectClause = dbSelectClause;
        }

        public enAttributeFieldType FieldType { get; private set; }

        public String DBFieldName { get; private set; }

        public String DBSelectClause { get; private set; }
    }
}
