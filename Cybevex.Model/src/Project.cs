/*
 * Project record with a computed fragment check and a typed view over an integer flags field, plus
 * a key type and a collection indexed by ProjectGuid. FeatureFlags reads and writes
 * FeatureFlagsValue through casts, so the two always show the same flags. IsProjectFragment casts
 * ProjectTypeId afresh on each read.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class Project
    {
        public const int NameMaxLength = 100;
        public string Name { get; set; }
        public int ProjectId { get; set; }
        public Guid ProjectGuid { get; set; }
        public int ProjectTypeId { get; set; }
        public Guid BusinessUnitGuid { get; set; }        
        public Guid? SupplierGuid { get; set; }
        public DateTime? ModifiedDateUtc { get; set; }
        public string ModifiedBy { get; set; }
        public Guid? ModifiedByGuid { get; set; }
        public string Version { get; set; }
        public virtual ProjectVersionLatest ProjectVersion { get; set; }
        public string LockedBy { get; set; }
        public string CurrentVersionComment { get; set; }
        public int FeatureFlagsValue { get; set; }
        public bool IsMajorVersion { get; set; }
        public Guid? FolderGuid { get; set; }
        public DateTime? ImportModifiedDateUtc { get; set; }

        /// <summary>
        /// True only for FragmentPage and FragmentPortion; an id with no matching member casts to
        /// an unnamed value and gives false.
        /// </summary>
        public bool IsProjectFragment
        {
            get
            {
                var projectType = (Cybevex.Model.ProjectType)this.ProjectTypeId;
                return projectType == ProjectType.FragmentPage || projectType == ProjectType.FragmentPortion;
            }
        }

        public ProjectFeatureFlag FeatureFlags
        {
            get
            {
                return (ProjectFeatureFlag)FeatureFlagsValue;
            }
            set
            {
                FeatureFlagsValue = (int)value;
            }
        }
    }

    [Serializable]
    public class ProjectKey
    {
        public Guid ProjectGuid { get; set; }
        public ProjectType ProjectTypeId { get; set; }
        public string Version { get; set; }
    }
    
    /// <summary>
    /// Adding two projects with the same ProjectGuid throws, because KeyedCollection keys must be
    /// unique.
    /// </summary>
    [Serializable]
    public class ProjectCollection : System.Collections.ObjectModel.KeyedCollection<Guid, Project>
    {
        protected override Guid GetKeyForItem(Project item)
        {
            return item.ProjectGuid;
        }
    }
}
