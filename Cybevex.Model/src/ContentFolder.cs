/*
 * Describes a content folder and its parent. BusinessUnitGuid has no DataMember, so data contract
 * serialization omits it.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class ContentFolder
    {
        [DataMember]
        public Guid FolderGuid { get; set; }

        [DataMember]
        public string Name { get; set; }

        public Guid BusinessUnitGuid { get; set; }

        [DataMember]
        public Guid ParentFolderGuid { get; set; }

        private bool m_CanEdit;
        [DataMember]
        public bool CanEdit
        {
            // A folder with a FolderGuid of Guid.Empty always reports true, whatever was stored.
            // Any other folder returns the stored value.
            get
            {
                if (FolderGuid == Guid.Empty)
                {
                    return true;
                }
                else
                {
                    return m_CanEdit;
                }
            }
            set
            {
                m_CanEdit = value;
            }
        }
    }
}
