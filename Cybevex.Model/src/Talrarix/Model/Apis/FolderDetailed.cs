using System.Collections.Generic;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A folder with the full details of the forms published to it.
    /// </summary>
    public class FolderDetailed
    {
        public string Name { get; set; }
        public IEnumerable<ProjectGroupDetailed> ProjectGroups { get; set; }
    }
}
