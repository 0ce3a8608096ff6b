using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// Settings for one project import. The import targets the business unit, user and optional
    /// folder given here.
    /// </summary>
    [Serializable]
    public class ImportSettings
    {
        public Guid BusinessUnit { get; set; }
        public byte[] TenantKey { get; set; }
        public Guid UserGuid { get; set; }
        public Guid ProjectGuid { get; set; }
        public string ProjectName { get; set; }
        /// <summary>
        /// One entry per project in the package. Each entry has its own overwrite flag and source
        /// and destination GUIDs.
        /// </summary>
        public List<ProjectDetail> ProjectNames { get; set; }
        public bool OverwriteProject { get; set; }
        public bool OverwriteContentItems { get; set; }
        public bool OverwriteProjectNames { get; set; }
        public string ImportComment { get; set; }
        public Guid? FolderGuid { get; set; }
        /// <summary>
        /// True when FolderGuid is meant to replace the project's folder, also when it is null.
        /// </summary>
        public bool OverwriteFolderGuid { get; set; }

        /// <summary>
        /// Per-project choices for an import.
        /// </summary>
        [Serializable]
        public class ProjectDetail
        {
            /// <summary>
            /// New entries are selected for import unless the caller clears Import.
            /// </summary>
            public ProjectDetail()
            {
                // Import items by default
                Import = true;
            }
            public string Name { get; set; }
            public bool OverwriteProjectName { get; set; }
            public int ProjectTypeId { get; set; }
            public Guid SourceProjectGuid { get; set; }
            public Guid DestinationProjectGuid { get; set; }
            // UI only field to allow selected
            // project to export
            public bool Import { get; set; }
            public DateTime? ImportModifiedDateUtc { get; set; }
            public string Version { get; set; }
        }
    }
}
