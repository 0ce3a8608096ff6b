using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Web.Configuration;
using System.Xml;
using System.Xml.Linq;

namespace Talrarix.Encryption
{
    /// <summary>
    /// Password-based AES-CBC encryption of data kept in the database. The AES key, an HMAC key
    /// and an IV come from the password through PBKDF2. The plaintext is preceded by 8 bytes of
    /// its HMAC-SHA256, so a wrong key or altered data is refused with a CryptographicException.
    /// Password ciphertext starts with a random IV. App ciphertext uses the derived IV, so a
    /// 36-character tenant key encrypts to 48 bytes and fits the 50-byte TenantKey column; equal
    /// texts give equal App ciphertext. Writing uses a 256-bit key; aes256 = false reads data
    /// written with a 128-bit key. Text is UTF-8. The application key is the AppEncryptionKey
    /// application setting, which every program sharing the database must hold, because it
    /// protects the tenant keys.
    /// </summary>
    public static class Security
    {
        private const string APPKEYSETTING = "AppEncryptionKey";
        private const int IVSIZE = 16;
        private const int CHECKSIZE = 8;
        private const int ITERATIONS = 1000;
        // Not secret: the keys' strength comes from the password.
        private static readonly byte[] SALT = Encoding.ASCII.GetBytes("Talrarix.Encryption");

        public static byte[] Encrypt(string plainText, string password)
        {
            // Null is stored as empty text.
            return Protect(Encoding.UTF8.GetBytes(plainText ?? string.Empty), password, true);
        }

        public static string Decrypt(byte[] cipherText, string password)
        {
            return Decrypt(cipherText, password, true);
        }

        public static string Decrypt(byte[] cipherText, string password, bool aes256)
        {
            // Nothing stored (no licence file yet) is no text.
            if (cipherText == null)
                return null;
            return Encoding.UTF8.GetString(Unprotect(cipherText, password, aes256, true));
        }

        /// <summary>
        /// Reads the ciphertext from the stream's position to its end and returns the plaintext in
        /// a new stream at position 0.
        /// </summary>
        public static Stream Decrypt(Stream cipherStream, string password)
        {
            using (var buffer = new MemoryStream())
            {
                cipherStream.CopyTo(buffer);
                return new MemoryStream(Unprotect(buffer.ToArray(), password, true, true));
            }
        }

        public static void EncryptToStream(Stream output, byte[] data, string password)
        {
            byte[] cipherText = Protect(data, password, true);
            output.Write(cipherText, 0, cipherText.Length);
        }

        /// <summary>
        /// The document is written as UTF-8 without a byte order mark, so Decrypt gives back text
        /// that XDocument.Parse accepts.
        /// </summary>
        public static void EncryptToStream(Stream output, XDocument document, string password)
        {
            using (var buffer = new MemoryStream())
            {
                using (XmlWriter writer = XmlWriter.Create(buffer, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
                {
                    document.Save(writer);
                }
                EncryptToStream(output, buffer.ToArray(), password);
            }
        }

        public static byte[] AppEncrypt(string plainText)
        {
            return Protect(Encoding.UTF8.GetBytes(plainText ?? string.Empty), GetAppKey(), false);
        }

        public static string AppDecrypt(byte[] cipherText)
        {
            return AppDecrypt(cipherText, true);
        }

        public static string AppDecrypt(byte[] cipherText, bool aes256)
        {
            return Encoding.UTF8.GetString(Unprotect(cipherText, GetAppKey(), aes256, false));
        }

        private static string GetAppKey()
        {
            string key = WebConfigurationManager.AppSettings[APPKEYSETTING];
            if (string.IsNullOrEmpty(key))
            {
                throw new InvalidOperationException("The " + APPKEYSETTING + " application setting is missing.");
            }
            return key;
        }

        private static byte[] Protect(byte[] data, string password, bool randomIv)
        {
            byte[] macKey;
            byte[] iv;
            using (Aes aes = Aes.Create())
            {
                aes.Key = DeriveKeys(password, 32, out macKey, out iv);
                if (randomIv)
                {
                    aes.GenerateIV();
                    iv = aes.IV;
                }
                else
                {
                    aes.IV = iv;
                }

                byte[] plain = new byte[CHECKSIZE + data.Length];
                Buffer.BlockCopy(Check(macKey, data, 0, data.Length), 0, plain, 0, CHECKSIZE);
                Buffer.BlockCopy(data, 0, plain, CHECKSIZE, data.Length);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] body = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    if (!randomIv)
                        return body;

                    byte[] result = new byte[IVSIZE + body.Length];
                    Buffer.BlockCopy(iv, 0, result, 0, IVSIZE);
                    Buffer.BlockCopy(body, 0, result, IVSIZE, body.Length);
                    return result;
                }
            }
        }

        private static byte[] Unprotect(byte[] cipherText, string password, bool aes256, bool randomIv)
        {
            byte[] macKey;
            byte[] iv;
            using (Aes aes = Aes.Create())
            {
                aes.Key = DeriveKeys(password, aes256 ? 32 : 16, out macKey, out iv);
                int offset = 0;
                if (randomIv)
                {
                    if (cipherText.Length < IVSIZE)
                        throw Refused();
                    Buffer.BlockCopy(cipherText, 0, iv, 0, IVSIZE);
                    offset = IVSIZE;
                }
                aes.IV = iv;

                byte[] plain;
                try
                {
                    using (ICryptoTransform decryptor = aes.CreateDecryptor())
                    {
                        plain = decryptor.TransformFinalBlock(cipherText, offset, cipherText.Length - offset);
                    }
                }
                catch (CryptographicException)
                {
                    throw Refused();
                }

                if (plain.Length < CHECKSIZE)
                    throw Refused();
                byte[] check = Check(macKey, plain, CHECKSIZE, plain.Length - CHECKSIZE);
                int difference = 0;
                for (int i = 0; i < CHECKSIZE; i++)
                {
                    difference |= check[i] ^ plain[i];
                }
                if (difference != 0)
                    throw Refused();

                byte[] data = new byte[plain.Length - CHECKSIZE];
                Buffer.BlockCopy(plain, CHECKSIZE, data, 0, data.Length);
                return data;
            }
        }

        private static CryptographicException Refused()
        {
            return new CryptographicException("The data could not be decrypted: the key is wrong or the data was altered.");
        }

        private static byte[] Check(byte[] macKey, byte[] data, int offset, int count)
        {
            using (var hmac = new HMACSHA256(macKey))
            {
                return hmac.ComputeHash(data, offset, count);
            }
        }

        private static byte[] DeriveKeys(string password, int keySize, out byte[] macKey, out byte[] iv)
        {
            using (var deriveBytes = new Rfc2898DeriveBytes(password, SALT, ITERATIONS))
            {
                byte[] key = deriveBytes.GetBytes(keySize);
                macKey = deriveBytes.GetBytes(32);
                iv = deriveBytes.GetBytes(IVSIZE);
                return key;
            }
        }
    }
}
