using System;
using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A published project with the versions of its project and layout, as the published projects
    /// API hands it out.
    /// </summary>
    public class ProjectGroupDetailed
    {
        public Guid ProjectGroupGuid { get; set; }
        public string HelpText { get; set; }
        public string FinishPageMessage { get; set; }
        public string CompletionPageMessage { get; set; }
        public bool EnforceValidation { get; set; }
        public ProjectFeatureFlag FeatureFlags { get; set; }
        public bool MatchProjectVersion { get; set; }
        public bool OfflineDataSources { get; set; }
        public bool AllowSave { get; set; }
        public bool IsHomePage { get; set; }
        public DateTime SkinLastUpdated { get; set; }
        public ProjectReference Project { get; set; }
        public ProjectReference Layout { get; set; }
        public StyleDetail[] Styles { get; set; }
    }
}
