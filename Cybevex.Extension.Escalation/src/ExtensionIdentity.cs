namespace Cybevex.Extension.Escalation
{
    /// <summary>
    /// Provide general information about the extension functionality.
    /// </summary>
    public class ExtensionIdentity
    {
        /// <summary>
		/// Gets or sets the identifier.
		/// </summary>
		/// <value>The identifier.</value>
		public System.Guid Id { get; set; }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the module ID, or null for no module check.
        /// </summary>
        /// <value>The module identifier.</value>
        public string ModuleId { get; set; }
    }
}
