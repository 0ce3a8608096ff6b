using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Latest version of a project, one row per project.
    /// </summary>
    [Serializable]
    public class ProjectVersionLatest
    {
        public Guid ProjectGuid { get; set; }
        public string Version { get; set; }
        public DateTime? ModifiedDateUtc { get; set; }
        public Guid? ModifiedBy { get; set; }
        public string Definition { get; set; }
        public virtual Project Project { get; set; }
    }
}
