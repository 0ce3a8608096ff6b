// Stand-in for Aspose.Cells document properties: custom properties and the built-in author,
// company and title. They are read from and written to the package's property parts.
using System.Collections.Generic;

namespace Aspose.Cells.Properties
{
    public class DocumentProperty
    {
        internal DocumentProperty(string name, string value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }
        public string Value { get; set; }
    }

    public class CustomDocumentPropertyCollection
    {
        internal readonly List<DocumentProperty> Items = new List<DocumentProperty>();

        public int Count => Items.Count;

        public DocumentProperty this[int index] => Items[index];

        public DocumentProperty Add(string name, string value)
        {
            var prop = new DocumentProperty(name, value);
            Items.Add(prop);
            return prop;
        }
    }

    public class BuiltInDocumentPropertyCollection
    {
        public string Author { get; set; }
        public string Company { get; set; }
        public string Title { get; set; }
    }
}
