using System.IO;
using System.Printing;

namespace Cybevex.Extension.Action.Service
{
    /// <summary>
    /// Sends an XPS document to a printer through the Windows print spooler (System.Printing).
    /// </summary>
    public static class XpsPrintHelper
    {
        /// <summary>
        /// Spools the XPS stream as one job named jobName on printerName, with the given print
        /// ticket. fastCopy is handed to PrintQueue.AddJob.
        /// </summary>
        public static void Print(Stream xpsStream, PrintTicket printTicket, string printerName, string jobName, bool fastCopy)
        {
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xps");
            try
            {
                using (var file = File.Create(path))
                {
                    xpsStream.CopyTo(file);
                }

                using (var server = new LocalPrintServer())
                using (var queue = server.GetPrintQueue(printerName))
                {
                    queue.AddJob(jobName, path, fastCopy, printTicket);
                }
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
