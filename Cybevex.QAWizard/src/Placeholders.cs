using System;
using System.Collections.Generic;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// A document placeholder filled from an answer. Answer is set by the owning Placeholders
    /// collection.
    /// </summary>
    [Serializable]
    public class Placeholder
    {
        public string Name { get; set; }
        public PlaceholderReference CloseGapPlaceholder { get; set; }
        public Boolean External { get; set; }
        public Boolean ReverseHideValue { get; set; }
        public System.Guid ContentId { get; set; }
        public float ContentImageScale { get; set; }
        public Answer Answer { get; set; }
        /// <summary>
        /// Document to take template placeholder from
        /// </summary>
        public Guid DocumentGuid { get; set; }
        /// <summary>
        /// PlaceholderType
        /// </summary>
        public PlaceholderType PlaceholderType { get; set; }

        public Boolean HasCloseGap
        {
            get
            {
                // Throws when CloseGapPlaceholder is null. A reference with an empty name counts
                // as no close gap.
                return !String.IsNullOrEmpty(CloseGapPlaceholder.Name);
            }
        }

        /// <summary>
        /// Gets a placeholder reference to the placeholder
        /// </summary>
        public PlaceholderReference Reference
        {
            get
            {
                // Builds a new reference on every read, so changing the result does not affect
                // this placeholder.
                return new PlaceholderReference
                {
                    Name = Name,
                    Type = PlaceholderType
                };
            }
        }
    }

    /// <summary>
    /// A list that stamps its owning answer onto each placeholder added through Add.
    /// </summary>
    [Serializable]
    public class Placeholders : List<Placeholder>
    {
        /// <summary>
        /// The answer that these placeholders belong to
        /// </summary>
        internal Answer Answer
        {
            get
            {
                return m_Answer;
            }
            set
            {
                m_Answer = value;
            }
        }

        private Cybevex.QAWizard.Answer m_Answer;

        /// <summary>
        /// Add placeholder item to collection, sets the answer
        /// </summary>
        public new void Add(Placeholder item)
        {
            item.Answer = m_Answer;
            base.Add(item);
        }
    }
}
