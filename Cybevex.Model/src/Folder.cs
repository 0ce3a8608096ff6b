/*
 * Describes a named folder in a business unit. XmlSerializer skips its virtual Groups and
 * ProjectGroups lists.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [Serializable()]
    public class Folder
    {
        /// <summary>
        /// Upper length for Name; this class does not check it.
        /// </summary>
        public const int NameMaxLength = 50;

        public Guid FolderGuid { get; set; }
        public string Name { get; set; }
        public Guid BusinessUnitGuid { get; set; }

        [XmlIgnoreAttribute()]
        public virtual List<Group> Groups { get; set; }
        [XmlIgnoreAttribute()]
        public virtual List<ProjectGroup> ProjectGroups { get; set; }
    }
}
