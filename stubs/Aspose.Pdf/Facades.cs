// Stand-in for Aspose.Pdf.Facades: concatenation (real, through PDFsharp), usage-rights removal,
// and a viewer whose printing does nothing (no printer here).
using System;
using System.IO;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Aspose.Pdf.Facades
{
    public class PdfFileEditor
    {
        /// <summary>Writes one PDF holding the pages of every input, in order.</summary>
        public bool Concatenate(Stream[] inputStream, Stream outputStream)
        {
            using (var output = new PdfDocument())
            {
                foreach (var input in inputStream)
                    using (var source = PdfFiles.Open(PdfFiles.ReadAll(input), PdfDocumentOpenMode.Import))
                        foreach (PdfPage page in source.Pages)
                            output.AddPage(page);
                output.Save(outputStream, false);
            }
            return true;
        }
    }

    public class PdfFileSignature
    {
        private Document m_Document;

        public void BindPdf(Document srcDoc)
        {
            m_Document = srcDoc;
        }

        /// <summary>Drops the usage-rights signature (the catalog's /Perms entry).</summary>
        public void RemoveUsageRights()
        {
            m_Document.Pdf.Internals.Catalog.Elements.Remove("/Perms");
        }
    }

    public class PdfViewer : IDisposable
    {
        private byte[] m_Data;

        public void BindPdf(Stream srcStream)
        {
            m_Data = PdfFiles.ReadAll(srcStream);
        }

        /// <summary>No printer is here: nothing is printed.</summary>
        public void PrintDocumentWithSettings(System.Drawing.Printing.PrinterSettings printerSettings)
        {
        }

        public void Dispose()
        {
            m_Data = null;
        }
    }
}
