/*
 * Maps template file extensions to TemplateFormatType values and back, and pairs a format id with
 * a display name. GetID and GetExtension are static and keep no state.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class FormatType
    {
        public Model.TemplateFormatType FormatTypeId { get; set; }
        public String Name { get; set; }

        public static Model.TemplateFormatType GetID(String name)
        {
            // Lower-casing with the invariant culture lets ".DOCX" and ".docx" both give WordDocx;
            // the name must include its leading dot, and a null name throws
            // NullReferenceException.
            switch (name.ToLowerInvariant())
            {
                // Template extensions share a format with their document type, so
                // GetExtension(GetID(".dot")) returns ".doc", not ".dot".
                case ".doc":
                case ".dot":
                    return Model.TemplateFormatType.WordBinary;
                case ".docx":
                case ".dotx":
                    return Model.TemplateFormatType.WordDocx;
                case ".docm":
                    return Model.TemplateFormatType.WordDocm;
                case ".pptx":
                    return Model.TemplateFormatType.PowerPointPptx;
                case ".xsd":
                    return Model.TemplateFormatType.Xsd;
                case ".xlsx":
                    return Model.TemplateFormatType.ExcelXlsx;
                case ".xlsm":
                    return Model.TemplateFormatType.ExcelXlsm;
                case ".pdf":
                    return Model.TemplateFormatType.Pdf;
                case ".txt":
                    return Model.TemplateFormatType.Txt;
                case ".html":
                    return Model.TemplateFormatType.Html;
                case ".csv":
                    return Model.TemplateFormatType.Csv;
                case ".json":
                    return Model.TemplateFormatType.Json;
                // Any other text, such as "docx" without its dot, gives None.
                default:
                    return Model.TemplateFormatType.None;
            }
        }

        /// <summary>
        /// Returns the lower-case extension with its dot for each format GetID can return; None and
        /// any other value give an empty string.
        /// </summary>
        public static String GetExtension(Model.TemplateFormatType formatTypeId)
        {
            switch (formatTypeId)
            {
                case Model.TemplateFormatType.WordBinary:
                    return ".doc";
                case Model.TemplateFormatType.WordDocx:
                    return ".docx";
                case Model.TemplateFormatType.WordDocm:
                    return ".docm";
                case Model.TemplateFormatType.PowerPointPptx:
                    return ".pptx";
                case Model.TemplateFormatType.Xsd:
                    return ".xsd";
                case Model.TemplateFormatType.ExcelXlsx:
                    return ".xlsx";
                case Model.TemplateFormatType.ExcelXlsm:
                    return ".xlsm";
                case Model.TemplateFormatType.Pdf:
                    return ".pdf";
                case Model.TemplateFormatType.Txt:
                    return ".txt";
                case Model.TemplateFormatType.Html:
                    return ".html";
                case Model.TemplateFormatType.Csv:
                    return ".csv";
                case Model.TemplateFormatType.Json:
                    return ".json";
                default:
                    return "";
            }
        }
    }
}
