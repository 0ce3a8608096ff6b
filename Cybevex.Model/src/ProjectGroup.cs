/*
 * Settings of one published project group: content and layout projects and versions, publish
 * window, folder, styles, skin, feature flags and form behaviour switches.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectGroup
    {
        public Guid ProjectGroupGuid { get; set; }
        public int ProjectGroupId { get; set; }
        public bool AllowPreview { get; set; }
        public bool HideNavigationPane { get; set; }
        public bool EnforceAvailabilityPeriod { get; set; }
        public bool MatchProjectVersion { get; set; }
        public DateTime? PublishStartDate { get; set; }
        public DateTime? PublishFinishDate { get; set; }

        /// <summary>
        /// The text properties start as empty strings and the switches below start true;
        /// XmlSerializer runs the constructor, so elements missing from the XML keep these values.
        /// </summary>
        public string Name { get; set; } = "";

        public string HelpText { get; set; } = "";

        public string FinishText { get; set; } = "";

        public string PostGenerateText { get; set; } = "";

        public bool UpdateDocumentFields { get; set; } = true;

        public bool EnforceValidation { get; set; } = true;

        public bool ShowFormActivity { get; set; } = true;

        public bool AllowSave { get; set; } = true;

        public bool AutoCreateInProgressForms { get; set; } = true;

        public Guid ContentGuid { get; set; }
        /// <summary>
        /// LayoutGuid can be null, as distinct from Guid.Empty, while ContentGuid always holds a
        /// value, Guid.Empty when unset.
        /// </summary>
        public Guid? LayoutGuid { get; set; }
        public String ContentVersion { get; set; }
        public String LayoutVersion { get; set; }
        public Guid FolderGuid { get; set; }
        public StyleDetail[] Styles { get; set; }
        public ProjectFeatureFlag FeatureFlags { get; set; }
        public bool AllowRestart { get; set; }
        public bool OfflineDataSources { get; set; }
        public bool LogPageTransition { get; set; }
        public DateTime? SkinLastUpdated { get; set; }
        public TroubleshootingType TroubleshootingMode { get; set; }
        public bool IsHomePage { get; set; }
        public Skin Skin { get; set; }
        /// <summary>
        /// Folders is XmlIgnore, but Content and Layout are not, so XmlSerializer writes the whole
        /// Project objects as well.
        /// </summary>
        [XmlIgnore]
        public virtual List<Folder> Folders { get; set; }

        public virtual Project Content { get; set; }
        public virtual Project Layout { get; set; }
    }
}
