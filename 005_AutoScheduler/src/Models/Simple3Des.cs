using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace AutoScheduler.Models;

public sealed class Simple3Des : IDisposable
{
    private readonly TripleDESCryptoServiceProvider _tripleDes = new();

    public Simple3Des(string key)
    {
        _tripleDes.Key = TruncateHash(key, _tripleDes.KeySize / 8);
        _tripleDes.IV = TruncateHash(string.Empty, _tripleDes.BlockSize / 8);
    }

    private static byte[] TruncateHash(string key, int length)
    {
        using var sha1 = SHA1.Create();
        // Hash the key. 
        var keyBytes = Encoding.Unicode.GetBytes(key);
        var hash = sha1.ComputeHash(keyBytes);

        Array.Resize(ref hash, length);
        return hash;
    }

    public string EncryptData(string plaintext)
    {
        // Convert the plaintext string to a byte array.
        var plaintextBytes = Encoding.Unicode.GetBytes(plaintext);

        // Create the stream. 
        using var ms = new MemoryStream();

        // Create the encoder to write to the stream.
        using (var encStream = new CryptoStream(ms, _tripleDes.CreateEncryptor(), CryptoStreamMode.Write))
        {
            // Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length);
            encStream.FlushFinalBlock();
        }

        // Convert the encrypted stream to a printable string. 
        return Convert.ToBase64String(ms.ToArray());
    }

    public string DecryptData(string encryptedText)
    {
        // Convert the encrypted text string to a byte array. 
        var encryptedBytes = Convert.FromBase64String(encryptedText);

        using var ms = new MemoryStream();

        using (var encStream = new CryptoStream(ms, _tripleDes.CreateDecryptor(), CryptoStreamMode.Write))
        {
            encStream.Write(encryptedBytes, 0, encryptedBytes.Length);
            encStream.FlushFinalBlock();
        }

        // Convert the plaintext stream to a string. 
        return Encoding.Unicode.GetString(ms.ToArray());
    }

    public void Dispose()
    {
        _tripleDes.Dispose();
    }
}
