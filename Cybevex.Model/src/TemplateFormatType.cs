/*
 * Explicit codes run 0 to 14 with None as the zero default, so an unset value means no format.
 */
using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Output file format of generated document.
    /// </summary>    
    [Serializable]
    public enum TemplateFormatType
    {
        None = 0,
        WordBinary = 1,
        Fragment = 2,
        WordDocx = 3,
        WordDocm = 4,
        PowerPointPptx = 5,
        Xsd = 6,
        ExcelXlsx = 7,
        Pdf = 8,
        Txt = 9,
        Html = 10,
        Csv = 11,
        Json = 12,
        /// <summary>
        /// Numbered 13, not next to ExcelXlsx.
        /// </summary>
        ExcelXlsm = 13,
        ProjectResults = 14
    }
}
