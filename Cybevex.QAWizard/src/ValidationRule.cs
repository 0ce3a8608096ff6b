using Cybevex.Model;
using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Defines a validation rule
    /// </summary>
    [Serializable()]
    public class ValidationRule
    {
        /// <summary>
        /// A new rule starts with an empty Id; only Clone assigns a new one.
        /// </summary>
        Guid m_Id = Guid.Empty;
        ValidationRuleType m_RuleType;
        ComparisonType m_ComparisonType = ComparisonType.Equal;
        string m_Expression;
        string m_Message;

        /// <summary>
        /// Create a new instance of the current object
        /// </summary>
        /// <returns></returns>
        public ValidationRule Clone()
        {
            // Generate a new id because we are copying a rule
            ValidationRule cloned = new ValidationRule();
            // A copy gets a fresh Id, so it can sit in the same keyed list as its source without a
            // key clash.
            cloned.Id = System.Guid.NewGuid();
            // RuleType is copied before ComparisonType because setting it resets the comparison to
            // Equal.
            cloned.RuleType = RuleType;
            cloned.ComparisonType = ComparisonType;
            cloned.Expression = Expression;
            cloned.Message = Message;
            return cloned;
        }

        /// <summary>
        /// Gets or sets the id of the rule
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Guid Id
        {
            get { return m_Id; }
            set { m_Id = value; }
        }

        /// <summary>
        /// Gets or sets the type of rule
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ValidationRuleType RuleType
        {
            get { return m_RuleType; }
            set
            {
                if (m_RuleType != value)
                {
                    m_RuleType = value;
                    // Changing the rule type resets the comparison to Equal, so set RuleType
                    // before ComparisonType; the reverse order would discard the comparison.
                    m_ComparisonType = ComparisonType.Equal;
                }
            }
        }

        /// <summary>
        /// Gets or sets the comparison type of the rule
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ComparisonType ComparisonType
        {
            get { return m_ComparisonType; }
            set
            {
                // The value kept depends on the current RuleType: Length accepts any comparison,
                // Type accepts only Equal, StartWith or Contain, and every other type forces
                // Equal.
                switch (RuleType)
                {
                    case ValidationRuleType.Length:
                        m_ComparisonType = value;
                        break;
                    case ValidationRuleType.Type:
                        // For a Type rule, any other comparison is silently ignored and the
                        // previous value stays.
                        switch (value)
                        {
                            case ComparisonType.Equal:
                            case ComparisonType.StartWith:
                            case ComparisonType.Contain:
                                m_ComparisonType = value;
                                break;
                        }

                        break;
                    default:
                        m_ComparisonType = ComparisonType.Equal;
                        break;
                }
            }
        }

        /// <summary>
        /// Gets or sets the validation expression
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public string Expression
        {
            get { return m_Expression; }
            set { m_Expression = value; }
        }

        /// <summary>
        /// Gets or sets the message to display are validation failure
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public string Message
        {
            get { return m_Message; }
            set { m_Message = value; }
        }
    }
}
