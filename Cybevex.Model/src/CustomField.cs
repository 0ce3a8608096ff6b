/*
 * Serializable record of one field that a business unit defines, with its title, validation,
 * length and location.
 */
using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Business-unit-defined field.
    /// </summary>
    [Serializable]
    public class CustomField
    {
        public Guid BusinessUnitGuid { get; set; }
        public Int32 Id { get; set; }
        public string Title { get; set; }
        public ValidationType ValidationType { get; set; }
        public Int32 FieldLength { get; set; }
        /// <summary>
        /// Location is kept as a plain integer, not an enum.
        /// </summary>
        public Int32 Location { get; set; }
    }
}
