using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A reference to one version of a project, such as a fragment dependency or the layout of a
    /// published project.
    /// </summary>
    public class ProjectReference
    {
        public Guid ProjectGuid { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public DateTime ModifiedDateUtc { get; set; }
    }
}
