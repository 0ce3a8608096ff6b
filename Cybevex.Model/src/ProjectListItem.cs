/*
 * Summary row for a project group: id, Guid, folder name, name, help text, last use time, log Guid
 * and feature flags.
 */
using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Lightweight representation of a project for display purposes.
    /// </summary>
    [Serializable]
    public class ProjectListItem
    {
        public int Id { get; set; }

        public Guid ProjectGroupGuid {get;set;}

        public string FolderName { get; set; }

        public string Name { get; set; }

        public string HelpText { get; set; }

        public DateTime? LastUsedUtc { get; set; }

        public Guid LogGuid { get; set; }

        public ProjectFeatureFlag FeatureFlags { get; set; }
    }
}
