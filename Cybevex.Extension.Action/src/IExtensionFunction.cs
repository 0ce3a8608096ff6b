using System;
using System.Collections.Generic;

namespace Cybevex.Extension.Action
{
    /// <summary>
    /// Available input for an extension
    /// </summary>
    public class AvailableInput
    {
        /// <summary>
        /// Input ID
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Unique Input name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Indicates whether input must be supplied
        /// </summary>
        public bool Required { get; set; }

        /// <summary>
        /// Indicates whether input can be translated.
        /// </summary>
        public bool AllowTranslation { get; set; }

        /// <summary>
        /// True if input is the key for `IGoMPairs`
        /// </summary>
        public bool IsKeyValue { get; set; }

        /// <summary>
        /// Input value type
        /// </summary>
        public ValueTypes ValueType { get; set; }

        /// <summary>
        /// Only used for value type `Enum`. List of available values
        /// </summary>
        public string[] EnumValues { get; set; }

        /// <summary>
        /// Defaults to one instance per input. Whether zero or negative values are checked is left
        /// to the consumer.
        /// </summary>
        public int InstanceLimit { get; set; } = 1;

        /// <summary>
        /// List of available inputs within the input group
        /// </summary>
        public List<AvailableInput> ChildInputs { get; set; }
    }

    /// <summary>
    /// Available output for an extension
    /// </summary>
    public class AvailableOutput
    {
        /// <summary>
        /// Output ID
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Unique output name
        /// </summary>
        public string Name { get; set; }
    }

    /// <summary>
    /// Available document for an extension
    /// </summary>
    public class AvailableDocument
    {
        /// <summary>
        /// ID of the template used to create the document
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Name of the General Template used to create the document
        /// </summary>
        public string TemplateName { get; set; }

        /// <summary>
        /// Format of the document
        /// </summary>
        public Cybevex.Model.OutputType Format { get; set; }
    }

    /// <summary>
    /// Input value types
    /// </summary>
    public enum ValueTypes
    {
        /// <summary>
        /// Can have an value
        /// </summary>
        Any,

        /// <summary>
        /// Yes/No - `IGoMString` value will be `Yes` or `No`
        /// </summary>
        Boolean,

        /// <summary>
        /// Adds the `EnumValues` for the display. `IGoMString` value will be the value in `EnumValues`
        /// </summary>
        Enum,

        /// <summary>
        /// Document selector
        /// </summary>
        Document,

        /// <summary>
        /// No actual value - container for other inputs only.
        /// </summary>
        None,

        /// <summary>
        /// Repeated value - container for other inputs only.
        /// </summary>
        Repeated
    }
}
