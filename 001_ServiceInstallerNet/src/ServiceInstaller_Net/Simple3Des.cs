/*
 * Encrypts strings with Triple DES into Base64 and back. The key is a SHA-1 hash of the given
 * string fitted to the key length, and the IV comes from the same hash of a fixed input, so equal
 * text and key always give equal output.
 */
using System.Security.Cryptography;
using System.Text;

namespace ServiceInstaller_Net
{
    public sealed class Simple3Des : IDisposable
    {
        private readonly TripleDESCryptoServiceProvider _tripleDes =
            new TripleDESCryptoServiceProvider();

        public Simple3Des(string key)
        {
            // SHA-1 yields 20 bytes. The default 192-bit key needs 24, so Array.Resize appends
            // four zero bytes, while the 64-bit block size cuts the IV hash to its first 8 bytes.
            _tripleDes.Key = TruncateHash(key, _tripleDes.KeySize / 8);
            _tripleDes.IV = TruncateHash(string.Empty, _tripleDes.BlockSize / 8);
        }

        private static byte[] TruncateHash(string key, int length)
        {
            using SHA1 sha1 = SHA1.Create();
            byte[] keyBytes = Encoding.Unicode.GetBytes(key);
            byte[] hash = sha1.ComputeHash(keyBytes);
            Array.Resize(ref hash, length);
            return hash;
        }

        public string EncryptData(string plaintext)
        {
            // Encoding.Unicode gives two bytes per character, padded to whole 8-byte blocks; e.g.
            // "abc" is 6 bytes, encrypts to 8 and becomes 12 Base64 characters.
            byte[] plaintextBytes = Encoding.Unicode.GetBytes(plaintext);

            using MemoryStream ms = new MemoryStream();
            using (CryptoStream cs = new CryptoStream(
                ms,
                _tripleDes.CreateEncryptor(),
                CryptoStreamMode.Write))
            {
                cs.Write(plaintextBytes, 0, plaintextBytes.Length);
                cs.FlushFinalBlock();
            }

            return Convert.ToBase64String(ms.ToArray());
        }

        public string DecryptData(string encryptedText)
        {
            byte[] encryptedBytes = Convert.FromBase64String(encryptedText);

            using MemoryStream ms = new MemoryStream();
            using (CryptoStream cs = new CryptoStream(
                ms,
                _tripleDes.CreateDecryptor(),
                CryptoStreamMode.Write))
            {
                cs.Write(encryptedBytes, 0, encryptedBytes.Length);
                cs.FlushFinalBlock();
            }

            return Encoding.Unicode.GetString(ms.ToArray());
        }

        public void Dispose()
        {
            _tripleDes.Dispose();
        }
    }
}
