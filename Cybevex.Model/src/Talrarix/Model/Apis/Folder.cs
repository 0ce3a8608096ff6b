using System.Collections.Generic;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A folder with the projects published to it.
    /// </summary>
    public class Folder
    {
        public string Name { get; set; }
        public IEnumerable<ProjectGroup> ProjectGroups { get; set; }
    }
}
