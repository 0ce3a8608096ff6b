/*
 * Output document formats with explicit codes, in which 9 and 13 are skipped, so casting either
 * number gives an unnamed value; None is 0 and thus the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum OutputType
    {
        None = 0,
        Doc = 1,
        Xml = 2,
        Docx = 3,
        Pdf = 4,
        Rtf = 5,
        Odt = 6,
        Xps = 7,
        Mht = 8,
        PdfA = 10,
        Docx2010 = 11,
        Pptx = 12,
        PresPdf = 14,
        Odp = 15,
        PresXps = 16,
        PresPdfA = 17,
        Ps = 18,
        Xlsx = 19,
        Xls = 20,
        SpreadXps = 21,
        SpreadPdf = 22,
        SpreadPdfA = 23,
        Ods = 24,
        Txt = 25,
        Html = 26,
        Csv = 27,
        Json = 28
    }
}
