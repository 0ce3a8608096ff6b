using System;
namespace Cybevex.Extension.CustomQuestion
{
    /// <summary>
    /// Identifing information about an extension
    /// </summary>
    public class ExtensionIdentity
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
        /// Gets or sets the module identifier.
        /// </summary>
        /// <value>The module identifier.</value>
        public string ModuleId { get; set; }
        /// <summary>
        /// Preview html used in the control selection.
        /// </summary>
        /// <value>The preview html.</value>
        public string PreviewHtml { get; set; }
    }
}
