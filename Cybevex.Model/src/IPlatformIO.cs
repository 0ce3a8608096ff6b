/*
 * Abstracts file-system access: checking for and creating directories, a product temp path, and
 * reading or writing bytes, with an asynchronous write that takes its data from a Stream.
 */
using System.Threading.Tasks;

namespace Cybevex.Model
{
    public interface IPlatformIO
    {
        bool DirectoryExists(string path);
        void CreateDirectory(string path);
        string GetProductTempPath();
        System.IO.Stream OpenRead(string path);
        byte[] ReadAllBytes(string path);
        void WriteAllBytes(string path, byte[] data);
        Task WriteAllBytesAsync(string path, System.IO.Stream data);
    }
}
