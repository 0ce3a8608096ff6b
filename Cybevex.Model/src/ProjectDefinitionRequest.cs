/*
 * Serializable request carrying a project Guid, its documents, styles and XML, and a folder Guid
 * whose setter turns Guid.Empty into null.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectDefinitionRequest
    {
        private Guid? m_FolderGuid;

        public Guid ProjectGuid { get; set; }
        [XmlElement(IsNullable = true)]
        public DocumentBinary[] Documents { get; set; }
        public StyleDetail[] Styles { get; set; }
        public bool IsNewVersion { get; set; }
        public string Xml { get; set; }
        public Guid OriginalProjectGuid { get; set; }
        
        public Guid? FolderGuid 
        { 
            get
            {
                return m_FolderGuid;
            }
            set
            {
                // Storing Guid.Empty as null means readers see either null or a real Guid, never
                // the empty one.
                if (value ==  Guid.Empty)
                {
                    m_FolderGuid = null;
                }
                else
                {
                    m_FolderGuid = value; 
                }
            }
        }
    }
}
