using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Represents a single validation error
    /// </summary>
    [Serializable()]
    public class ValidationError
    {
        /// <summary>
        /// The item the validation occurred on
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Object Item { get; set; }
        /// <summary>
        /// The sub item the validation occurred on
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public Object SubItem { get; set; }
        /// <summary>
        /// The type of error
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public ValidationErrorType ErrorType { get; set; }
        /// <summary>
        /// Error level of the error
        /// </summary>
        /// <value></value>
        /// <returns></returns>
        public int ErrorLevel { get; set; }
        /// <summary>
        /// Message text for the error
        /// </summary>
        /// <value></value>
        /// <returns>String</returns>
        public String Message { get; set; }
    }
}
