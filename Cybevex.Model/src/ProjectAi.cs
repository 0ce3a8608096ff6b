using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A project in the view of available projects.
    /// </summary>
    [Serializable]
    public class ProjectAi
    {
        public Guid ProjectGuid { get; set; }
    }
}
