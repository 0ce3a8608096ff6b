using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Repeat settings shared by questions and sections that can repeat.
    /// </summary>
    public interface IRepeatSource
    {
        /// <summary>
        /// For a repeating section with a datafiltered source, will create the question on the first occurrence
        /// </summary>
        bool CreateMinimumRepeats { get; set; }
        /// <summary>
        /// Read-only flag for whether content is enabled.
        /// </summary>
        bool IsContentEnabled { get; }

        /// <summary>
        /// Whether to create document elements during generation
        /// </summary>
        bool IsDocumentEnabled { get; set; }
        /// <summary>
        /// Turns repetition on or off for this source.
        /// </summary>
        bool IsRepeated { get; set; }
        /// <summary>
        /// Maximum and minimum are strings, holding formulas rather than fixed counts.
        /// </summary>
        string MaximumRepeats { get; set; }
        /// <summary>
        /// Minimum count, held as a string like the maximum.
        /// </summary>
        string MinimumRepeats { get; set; }
        /// <summary>
        /// Placeholders that are repeated for each occurrence.
        /// </summary>
        List<PlaceholderReference> RepeatPlaceholders { get; set; }
        /// <summary>
        /// Default Guid of the question that provides the data source.
        /// </summary>
        Guid DatasourceQuestionDefaultGuid { get; set; }

        /// <summary>
        /// Whether to do the dynamic repeat from this question
        /// </summary>
        bool IsEditableDrivenRepeat { get; set; }

        /// <summary>
        /// Whether to show the "Fill Down" button.
        /// </summary>
        bool ShowFillDownButton { get; set; }

        /// <summary>
        /// Formula to use for the generated section description value
        /// </summary>
        string RepeatName { get; set; }
    }
}
