/*
 * Applies one embedded license file to the Aspose Words, Slides, Cells and Pdf libraries by
 * reading the same stream four times, and registers a Newtonsoft JSON Schema license key.
 */
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using Newtonsoft.Json.Schema;

namespace Cybevex.License
{
    public class LicenseOptions
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SetLicense()
        {
            // The using disposes the stream only after all four libraries have read it.
            using (Stream stream = GetEmbeddedLicense())
            if (stream != null)
            {
                Aspose.Words.License words_license = new Aspose.Words.License();
                words_license.SetLicense(stream);
                
                // Each SetLicense call reads the stream forward, so rewinding to the start lets
                // the next library read the whole file again.
                stream.Position = 0;
                Aspose.Slides.License slide_license = new Aspose.Slides.License();
                slide_license.SetLicense(stream);
                
                stream.Position = 0;
                Aspose.Cells.License cell_license = new Aspose.Cells.License();
                cell_license.SetLicense(stream);

                stream.Position = 0;
                Aspose.Pdf.License pdf_license = new Aspose.Pdf.License();
                pdf_license.SetLicense(stream);
            }

            // This sits outside the null check, so it runs even when the embedded file is missing.
            Newtonsoft.Json.Schema.License.RegisterLicense("YOUR-JSON-SCHEMA-LICENSE-KEY");
        }

        private static Stream GetEmbeddedLicense()
        {
            // Returns null if no resource has exactly this name, including namespace; the four
            // libraries then stay unlicensed.
            return Assembly.GetExecutingAssembly().GetManifestResourceStream("Cybevex.License.Aspose.Total.lic");
        }
    }
}
