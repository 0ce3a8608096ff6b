/*
 * Serves library binaries by reading files directly from a path, while GUID lookup, text lookup
 * and updates return null, an empty string or do nothing.
 */
using System;
using System.IO;

namespace Cybevex.Library
{
    public class FileshareLibraryProvider : LibraryProvider
    {
        public override byte[] GetBinary(string connectionString, string uniqueId, string referenceId, DateTime publishedBy)
        {
            try
            {
                // referenceId is used as the file path itself; the other arguments are ignored.
                // Any read failure, including a missing file, yields null instead of an exception.
                return System.IO.File.ReadAllBytes(referenceId);
            }
            catch (FileNotFoundException)
            {
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public override byte[] GetBinary(string connectionString, Guid dataGuid)
        {
            return null;
        }

        public override string GetText(string connectionString, string uniqueId, DateTime publishedBy)
        {
            return "";
        }

        public override bool IsLink
        {
            get
            {
                // Every item from this provider reports as a link.
                return true;
            }
        }

        public override void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension)
        {
            //Do nothing
        }

        public override void UpdateText(string connectionString, string uniqueId, string itemData)
        {
            //Do nothing
        }
    }
}
