using System;
using Cybevex.Model;

namespace Cybevex.Extension.CustomQuestion
{
    /// <summary>
    /// Describes the object types the control can produce
    /// </summary>
    public class AvailableOutput
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>The identifier.</value>
        public Guid Id { get; set; }
        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets the type of the output.
        /// </summary>
        /// <value>The type of the output.</value>
        public CustomQuestionOutputType OutputType { get; set; }
    }
}
