using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Placeholder mapping data for a wizard question
    /// </summary>
    [Serializable()]
    public class Placeholder
    {
       /// <summary>
       /// Name of the wizard value
       /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Placeholder to close the gap if the value is hidden
        /// </summary>
        public PlaceholderReference CloseGapPlaceholder { get; set; }

        /// <summary>
        /// A close gap applies only when a reference exists and it has a non-empty name.
        /// </summary>
        public bool HasCloseGap
        {
            get { return CloseGapPlaceholder != null && !String.IsNullOrEmpty(CloseGapPlaceholder.Name); }
        }
        public bool External { get; set; }
		public bool ReverseHideValue { get; set; }
	    public Guid ContentId { get; set; }
        public double ContentImageScale { get; set; }
	    public Guid DocumentGuid { get; set; }
        public PlaceholderType PlaceholderType { get; set; }
        public string XmlNamespace { get; set; }
        public PlaceholderBehaviour Behaviour { get; set; }
        public string StyleName { get; set; }

        /// <summary>
        /// A new reference object is built on every read, so changes made to the returned value are
        /// not written back to this placeholder.
        /// </summary>
        public PlaceholderReference Reference
        {
            get {
                    return new PlaceholderReference
                                {
                                    Name = Name,
                                    Type = PlaceholderType,
                                    SchemaNamespace = XmlNamespace
                                };
                }
        }
    }
}
