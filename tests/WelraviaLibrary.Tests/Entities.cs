/*
 * A test entity that maps a person to tblPerson: three properties carry field and select-clause
 * attributes, KeywordsCache carries none, and archiving keys each record by its ID.
 */
using System;
using Welravia.Library.Attributes;
using Welravia.Library.Entities;

namespace WelraviaLibrary.Tests
{
    [Serializable]
    public class CEPerson : CEntityBase, IArchiveable
    {
        [CAttributeFieldSetting(enAttributeFieldType.InternalHidden, "PersonID", "main.PersonID")]
        public int ID { get; set; }
        [CAttributeFieldSetting(enAttributeFieldType.InternalHidden, "Name", "main.Name AS Name")]
        public string Name { get; set; }
        [CAttributeFieldSetting(enAttributeFieldType.InternalHidden, "Born", "main.Born")]
        public DateTime? Born { get; set; }
        public string KeywordsCache { get; set; }
        /// <summary>
        /// The alias main matches the prefix that each property's select clause uses.
        /// </summary>
        public override string DBSelectFrom { get { return "tblPerson main"; } }
        public string ArchiveKeyString() { return ID.ToString(); }
        public string ArchiveTable() { return "tblPerson"; }
    }
}
