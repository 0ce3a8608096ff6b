using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Represents a filter that has been applied to user searches.
    /// </summary>
    [Serializable]
    public class UserFilter
    {
        public int Id { get; set; }

        public string FieldName { get; set; }

        public string Value { get; set; }

        /// <summary>
        /// Creates a clone of this filter.
        /// </summary>
        /// <param name="keepAnswers">Whether the answers should be
        /// cloned with this user filter.</param>
        public UserFilter Clone(bool keepAnswers)
        {
            UserFilter filter = new UserFilter();
            filter.Id = this.Id;
            filter.FieldName = this.FieldName;
            if (keepAnswers) filter.Value = this.Value;
            return filter;
        }
    }
}
