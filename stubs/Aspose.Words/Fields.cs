// Stand-in for Aspose.Words.Fields (FieldType, FieldOptions). Fields are written as field
// characters and codes; their results are computed by Word when it opens the document.
namespace Aspose.Words.Fields
{
    public enum FieldType { FieldPage, FieldNumPages }

    public enum FieldUpdateCultureSource { CurrentThread }

    public class FieldOptions
    {
        public FieldUpdateCultureSource FieldUpdateCultureSource { get; set; }
    }
}
