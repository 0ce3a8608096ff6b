using System;
namespace Cybevex.Extension.CustomQuestion
{
    /// <summary>
    /// Describes an input on a control
    /// </summary>
    public class AvailableInput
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
        /// Gets or sets a value indicating whether this input is required. 
        /// </summary>
        /// <value><c>true</c> if required; otherwise, <c>false</c>.</value>
        public bool Required { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this input is a key value.
        /// </summary>
        /// <value><c>true</c> if this instance is key value; otherwise, <c>false</c>.</value>
        public bool IsKeyValue { get; set; }
        /// <summary>
        /// Gets or sets the how many times this input can appear on the control
        /// </summary>
        /// <value>The instance limit (default is 1).</value>
        public int InstanceLimit { get; set; } = 1;

        /// <summary>
        /// Gets or sets the type of the value.
        /// </summary>
        /// <value>The type of the value.</value>
        public ValueTypes ValueType { get; set; }

        /// <summary>
        /// Gets or sets the enum values (only if <c>ValueType</c> is ValueTypes.Enum)
        /// </summary>
        /// <value>The enum values.</value>
        public string[] EnumValues { get; set; }
    }
}
