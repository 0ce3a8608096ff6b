using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A published project (or a group) as listed to clients.
    /// </summary>
    public class ProjectGroup
    {
        public Guid ProjectGroupGuid { get; set; }
        public string Name { get; set; }
        public Guid GroupGuid { get; set; }
    }
}
