using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    /// <summary>
    /// Represents a Group that is associated to a Folder
    /// </summary>
    [Serializable()]
    public class FolderGroup
    {
        private Guid m_GroupGuid;
        private Guid m_FolderGuid;

        /// <summary>
        /// Gets or sets the Guid of the Group object that is linked
        /// </summary>
        public Guid GroupGuid
        {
            get { return m_GroupGuid; }
            set { m_GroupGuid = value; }
        }

        /// <summary>
        /// Gets or sets the Guid of the Folder Guid that the Group object is linked to
        /// </summary>
        public Guid FolderGuid
        {
            get { return m_FolderGuid; }
            set { m_FolderGuid = value; }
        }
    }
}
