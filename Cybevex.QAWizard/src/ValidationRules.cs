using Cybevex.Model;
using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// List of validation rules
    /// </summary>
    [Serializable()]
    public class ValidationRules : CybevexCollectionBase<string, ValidationRule>
    {
        /// <summary>
        /// Overridden GetKeyForItem
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        protected override string GetKeyForItem(ValidationRule item)
        {
            // The key is the Id's string form, so two rules with the same Id collide as duplicate
            // keys; a rule left at Guid.Empty shares its key with every other such rule.
            return item.Id.ToString();
        }
    }
}
