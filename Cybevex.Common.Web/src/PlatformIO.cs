/*
 * Implements the IPlatformIO file-system interface by passing each call to System.IO's Directory,
 * File and Path. The members are explicit interface implementations, so they can only be called
 * through an IPlatformIO reference.
 */
using Cybevex.Model;
using System.IO;
using System.Threading.Tasks;

namespace Cybevex.Common.Web
{
    public class PlatformIO : IPlatformIO
    {
        bool IPlatformIO.DirectoryExists(string path)
        {
            return Directory.Exists(path);
        }

        void IPlatformIO.CreateDirectory(string path)
        {
            Directory.CreateDirectory(path);
        }

        string IPlatformIO.GetProductTempPath()
        {
            // Returns a fixed subfolder of the current temp directory; nothing here checks that it
            // exists or creates it.
            return Path.Combine(Path.GetTempPath(), "CybevexTemp");
        }

        Stream IPlatformIO.OpenRead(string path)
        {
            return File.OpenRead(path);
        }

        byte[] IPlatformIO.ReadAllBytes(string path)
        {
            return File.ReadAllBytes(path);
        }

        void IPlatformIO.WriteAllBytes(string path, byte[] data)
        {
            File.WriteAllBytes(path, data);
        }

        async Task IPlatformIO.WriteAllBytesAsync(string path, System.IO.Stream data)
        {
            // FileMode.Create overwrites any existing file, and the final true opens the stream
            // for asynchronous I/O. The copy starts at the source stream's current position.
            using (FileStream newFile = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None, 4096, true))
            {
                await data.CopyToAsync(newFile);
            }
        }
    }
}
