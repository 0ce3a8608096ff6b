/*
 * Role record with a business unit and a description, plus user and group lists that XmlSerializer
 * skips, and a collection indexed by RoleGuid in which duplicate RoleGuids throw on add.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [Serializable]
    public class Role
    {
        public const int DescriptionMaxLength = 50;
        public Guid RoleGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string Description { get; set; }

        /// <summary>
        /// XmlIgnore keeps these lists out of XML output and input; virtual lets subclasses
        /// override them.
        /// </summary>
        [XmlIgnore]
        public virtual List<User> Users { get; set; }

        [XmlIgnore]
        public virtual List<Group> Groups { get; set; }
    }

    [Serializable]
    public class RoleCollection : System.Collections.ObjectModel.KeyedCollection<Guid, Role>
    {
        protected override Guid GetKeyForItem(Role item)
        {
            return item.RoleGuid;
        }
    }
}
