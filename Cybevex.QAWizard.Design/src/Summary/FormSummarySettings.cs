/*
 * Serializable data holders with no logic: form-wide summary options, plus settings for a single
 * question and a single page.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design.Summary
{
    [Serializable]
    public class FormSummarySettings
    {
        public string ListSeparator { get; set; }
        public bool UpToCurrentPageOnly { get; set; }
        /// <summary>
        /// No list is created here, so ExcludedPages and ExcludedPageNames stay null until
        /// assigned.
        /// </summary>
        public IList<Guid> ExcludedPages { get; set; }
        public IList<string> ExcludedPageNames { get; set; }
        public bool CollapsiblePages { get; set; }
        public bool IncludePageLinks { get; set; }
        public bool EnableValidationCheck { get; set; }

        public bool IncludeComments { get; set; }
        public bool IncludeAllChoices { get; set; }
        public bool ShowPasswordText { get; set; }
    }

    [Serializable]
    public class QuestionSummarySettings
    {
        public enum QuestionSummaryInclude
        {
            Default,
            Visible,
            Active,
            Include,
            Exclude
        }

        /// <summary>
        /// A new instance starts with Include set to Default, the enum's first member.
        /// </summary>
        public QuestionSummaryInclude Include { get; set; }
        public string Title { get; set; }

        /// <summary>
        /// Nullable, so leaving it unset stays distinct from an explicit false.
        /// </summary>
        public bool? ShowAll { get; set; }
    }

    [Serializable]
    public class PageSummarySettings
    {
        public bool? Include { get; set; }
        public bool? Collapsible { get; set; }
        public string Title { get; set; }
    }
}
