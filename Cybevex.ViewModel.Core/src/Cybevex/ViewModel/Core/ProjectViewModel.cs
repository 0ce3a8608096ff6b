/*
 * Carries project-level page settings as plain settable properties. These cover the name,
 * page-mode and navigation flags, skin, theme HTML and CSS fragments, language and text direction,
 * user and business unit Guids, and platform and bundling flags. Nothing is computed or validated,
 * and every value is set by whoever builds the object.
 */
using Cybevex.Model;
using System;

namespace Cybevex.ViewModel.Core
{
    public class ProjectViewModel
    {

        public string Name { get; set; }
        /// <summary>
        /// TimeStamp starts as an empty string rather than null. Every other property keeps its
        /// type's default until assigned.
        /// </summary>
        public string TimeStamp { get; set; } = string.Empty;
        public string HtmlHelpText { get; set; }
        public bool IsWizardMode { get; set; }
        public bool IsPortal { get; set; }
        public bool IsPortalSave { get; set; }
        public bool ShowSignOut { get; set; }
        public bool ShowHome { get; set; }
        public Skin Skin { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public ProjectType ProjectType { get; set; }
        public LicenseType LicenseType { get; set; }
        public bool LocationCollectionEnabled { get; set; }
        public string HtmlHomeMessage { get; set; }
        public string HtmlHomeError { get; set; }
        public string ThemePageTitle { get; set; }
        public string HtmlThemeCss { get; set; }
        public string HtmlThemeWizardHeader { get; set; }
        public string HtmlThemeWizardHeaderLogo { get; set; }
        public string HtmlThemeWizardFooter { get; set; }
        public bool IsRightToLeft { get; set; }
        public string TwoLetterISOLanguageName { get; set; }
        public bool IsTemporaryUser { get; set; }
        public Guid UserGuid { get; set; }
        public string QueryString { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public bool UpdateLog { get; set; }
        public bool IsNative { get; set; }
        public string Platform { get; set; }
        public bool IsHomePage { get; set; }
        public bool Bundle { get; set; }
        public bool UseCdn { get; set; }

        public ProjectViewModel() { }
    }
}
