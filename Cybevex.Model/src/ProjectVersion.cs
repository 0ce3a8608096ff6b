using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One saved version of a project, one row per project per version.
    /// </summary>
    [Serializable]
    public class ProjectVersion
    {
        public Guid ProjectGuid { get; set; }
        public string Version { get; set; }
        public DateTime? ModifiedDateUtc { get; set; }
        public Guid? ModifiedBy { get; set; }
        public string Definition { get; set; }
        public string Comment { get; set; }
        public bool IsMajorVersion { get; set; }
        public int FeatureFlagsValue { get; set; }
        public DateTime? ImportModifiedDateUtc { get; set; }

        /// <summary>
        /// Typed view of FeatureFlagsValue, as on Project.
        /// </summary>
        public ProjectFeatureFlag FeatureFlags
        {
            get { return (ProjectFeatureFlag)FeatureFlagsValue; }
            set { FeatureFlagsValue = (int)value; }
        }
    }
}
