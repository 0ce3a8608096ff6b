using Cybevex.Model;
using System;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Information about a Page Validation error
    /// </summary>
    [Serializable()]
    public class ValidationError
    {
        /// <summary>
        /// Item is typed as object, so any kind of element can be reported as the source of an
        /// error.
        /// </summary>
        private object m_Item;
        private ValidationErrorType m_ErrorType;
        /// <summary>
        /// The shown code places no range on the level and assigns no meaning to its values.
        /// </summary>
        private int m_ErrorLevel;

        /// <summary>
        /// Gets or sets the item which produced the error
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public object Item
        {
            get { return m_Item; }
            set { m_Item = value; }
        }

        /// <summary>
        /// Gets or sets the type of the error
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ValidationErrorType ErrorType
        {
            get { return m_ErrorType; }
            set { m_ErrorType = value; }
        }

        /// <summary>
        /// Gets or sets the error level
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public int ErrorLevel
        {
            get { return m_ErrorLevel; }
            set { m_ErrorLevel = value; }
        }

        /// <summary>
        /// Gets or sets the message.
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public string Message { get; set; }
    }
}
