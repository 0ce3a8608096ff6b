using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A custom field of the business unit: its id, title, input validation, length and where it is
    /// used (CustomFieldLocation value).
    /// </summary>
    public class CustomField
    {
        public int CustomFieldId { get; set; }
        public string Title { get; set; }
        public ValidationType ValidationType { get; set; }
        public int FieldLength { get; set; }
        public int Location { get; set; }
    }
}
