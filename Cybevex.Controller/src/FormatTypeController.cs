/*
 * Builds a fixed in-memory list of four template formats, pairing each TemplateFormatType value
 * with its display name, without reading from the database.
 */
using Cybevex.Common;
using Cybevex.Dal;
using Cybevex.Model;
using System.Data.Common;

namespace Cybevex.Controller
{
    public class FormatTypeController
    {
        public static FormatTypeCollection GetFormatTypes()
        {
            var types = new FormatTypeCollection();

            // Document
            types.Add(new FormatType() { FormatTypeId = TemplateFormatType.WordDocx, Name = "Microsoft Word Document" });

            // Macro enabled doc
            types.Add(new FormatType() { FormatTypeId = TemplateFormatType.WordDocm, Name = "Microsoft Word Macro-Enabled Document" }); 

            // Document
            types.Add(new FormatType() { FormatTypeId = TemplateFormatType.WordBinary, Name = "Microsoft Word 97-2003 Document" });

            // Presentation
            types.Add(new FormatType() { FormatTypeId = TemplateFormatType.PowerPointPptx, Name = "Microsoft PowerPoint Presentation" });

            // A new collection is built on every call, so callers can change it without affecting
            // later calls.
            return types;
        }
    }
}
