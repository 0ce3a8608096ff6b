// Shared by the Aspose.Cells and Aspose.Slides stand-ins: writes custom document properties into
// an Open XML package's custom properties part.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.Packaging;
using Vt = DocumentFormat.OpenXml.VariantTypes;

namespace AsposeStandIn
{
    /// <summary>
    /// Turns name and value pairs into custom properties with ids counting up from 2, typed as
    /// bool, int, UTC file time or invariant string, and reads them back into those four kinds,
    /// leaving any other element as its text.
    /// </summary>
    internal static class OfficeProperties
    {
        private const string FormatId = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";

        public static void WriteCustom(CustomFilePropertiesPart part, IEnumerable<KeyValuePair<string, object>> properties)
        {
            var props = new Properties();
            int id = 2;
            foreach (var kv in properties)
            {
                var prop = new CustomDocumentProperty { FormatId = FormatId, PropertyId = id++, Name = kv.Key };
                switch (kv.Value)
                {
                    case bool b: prop.Append(new Vt.VTBool(b ? "true" : "false")); break;
                    case int i: prop.Append(new Vt.VTInt32(i.ToString(CultureInfo.InvariantCulture))); break;
                    case DateTime d: prop.Append(new Vt.VTFileTime(d.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture))); break;
                    default: prop.Append(new Vt.VTLPWSTR(Convert.ToString(kv.Value, CultureInfo.InvariantCulture) ?? "")); break;
                }
                props.Append(prop);
            }
            part.Properties = props;
            part.Properties.Save();
        }

        /// <summary>The properties of the part as name and value (string, bool, int or DateTime).</summary>
        public static List<KeyValuePair<string, object>> ReadCustom(CustomFilePropertiesPart part)
        {
            var result = new List<KeyValuePair<string, object>>();
            if (part?.Properties == null) return result;
            foreach (var prop in part.Properties.Elements<CustomDocumentProperty>())
            {
                object value = prop.InnerText;
                if (prop.VTBool != null) value = prop.VTBool.Text == "true" || prop.VTBool.Text == "1";
                else if (prop.VTInt32 != null && int.TryParse(prop.VTInt32.Text, out int i)) value = i;
                else if (prop.VTFileTime != null && DateTime.TryParse(prop.VTFileTime.Text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out DateTime d)) value = d;
                result.Add(new KeyValuePair<string, object>(prop.Name?.Value, value));
            }
            return result;
        }
    }
}
