/*
 * Encrypt turns a string into bytes and Decrypt turns bytes back into a string, each with an
 * overload that also takes a password.
 */
namespace Cybevex.Model
{
    public interface IDataProtect
    {
        byte[] Encrypt(string plainText);
        byte[] Encrypt(string plainText, string password);

        string Decrypt(byte[] cipherText);
        string Decrypt(byte[] cipherText, string password);
    }
}
