/*
 * Passes each IDataProtect call straight to Security. The two Encrypt overloads give different
 * formats: password ciphertext starts with a random IV, while application-key ciphertext has none,
 * so each must be read back by its matching Decrypt.
 */
using Cybevex.Model;

namespace Talrarix.Encryption
{
    /// <summary>
    /// IDataProtect over Security: without a password the application key is used.
    /// </summary>
    public class SecurityDataProtect : IDataProtect
    {
        public byte[] Encrypt(string plainText)
        {
            return Security.AppEncrypt(plainText);
        }

        public byte[] Encrypt(string plainText, string password)
        {
            return Security.Encrypt(plainText, password);
        }

        public string Decrypt(byte[] cipherText)
        {
            // Reads only data written with a 256-bit key; data written with a 128-bit key needs
            // Security.AppDecrypt with aes256 false.
            return Security.AppDecrypt(cipherText);
        }

        public string Decrypt(byte[] cipherText, string password)
        {
            // A null ciphertext gives null here.
            return Security.Decrypt(cipherText, password);
        }
    }
}
