/*
 * Wraps TripleDES with a key derived from a passphrase, turning strings into Base64 ciphertext and
 * back. Text is handled as UTF-16 bytes in both directions.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using Microsoft.VisualBasic.CompilerServices;

namespace BusinessLogUpdater
{
    public sealed class Crypto
    {
        private TripleDESCryptoServiceProvider TripleDes;

        /// <summary>
        /// SHA-1 of the key's UTF-16 bytes gives 20 bytes, copied into a zeroed array of the
        /// requested length. For the 24-byte key the last 4 bytes stay zero; for the 8-byte IV only
        /// the first 8 are kept.
        /// </summary>
        private byte[] TruncateHash(string key, int length)
        {
            SHA1CryptoServiceProvider SHA = new SHA1CryptoServiceProvider();

            byte[] HashKey = System.Text.Encoding.Unicode.GetBytes(key);

            return (byte[])Utils.CopyArray(SHA.ComputeHash(HashKey), new byte[length]);
        }

        /// <summary>
        /// A null key, such as an unset environment variable, throws ArgumentNullException in
        /// Encoding.GetBytes.
        /// </summary>
        public Crypto(string key)
        {
            TripleDes = new TripleDESCryptoServiceProvider();
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize / 8);
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize / 8);
        }

        /// <summary>
        /// Example: 10 characters become 20 bytes, padded to 24 bytes, which gives 32 Base64
        /// characters.
        /// </summary>
        public string EncryptData(string textinput)
        {
            byte[] textBytes = System.Text.Encoding.Unicode.GetBytes(textinput);

            MemoryStream ms = new MemoryStream();

            CryptoStream encStream = new CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write);

            encStream.Write(textBytes, 0, textBytes.Length);
            encStream.FlushFinalBlock();

            return Convert.ToBase64String(ms.ToArray());

        }
        /// <summary>
        /// An empty string decrypts to an empty string. Non-Base64 input throws FormatException,
        /// and ciphertext made with another key normally throws CryptographicException at
        /// FlushFinalBlock.
        /// </summary>
        public string DecryptData(string encryptedtext)
        {
            byte[] encryptedBytes = Convert.FromBase64String(encryptedtext);

            MemoryStream ms = new MemoryStream();

            CryptoStream decStream = new CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write);

            if (Operators.CompareString(encryptedtext, "", false) > 0)
            {
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length);
                decStream.FlushFinalBlock();
            }

            return System.Text.Encoding.Unicode.GetString(ms.ToArray());
        }
    }
}
