/*
 * Encrypts and decrypts strings with TripleDES, turning UTF-16 text into Base64 ciphertext and
 * back. The key is the SHA-1 hash of the UTF-16 bytes of the key string, cut or padded to the key
 * size. One instance uses the same key and IV for every call.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace BusinessLogService
{
	public sealed class Crypto
	{
		private TripleDESCryptoServiceProvider TripleDes;

		private byte[] TruncateHash(string key, int length)
		{
			SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider();
			byte[] hash = sha1.ComputeHash(Encoding.Unicode.GetBytes(key));
			byte[] result = new byte[length];
			// SHA-1 gives 20 bytes. A 24-byte key keeps its last 4 bytes at zero, and a shorter
			// length takes only the leading hash bytes.
			Array.Copy(hash, result, Math.Min(hash.Length, length));
			return result;
		}

		public Crypto(string key)
		{
			TripleDes = new TripleDESCryptoServiceProvider();
			TripleDes.Key = TruncateHash(key, TripleDes.KeySize / 8);
			TripleDes.IV = TruncateHash("", TripleDes.BlockSize / 8);
		}

		public string EncryptData(string textinput)
		{
			byte[] bytes = Encoding.Unicode.GetBytes(textinput);
			MemoryStream memoryStream = new MemoryStream();
			CryptoStream cryptoStream = new CryptoStream(memoryStream, TripleDes.CreateEncryptor(), CryptoStreamMode.Write);
			cryptoStream.Write(bytes, 0, bytes.Length);
			cryptoStream.FlushFinalBlock();
			return Convert.ToBase64String(memoryStream.ToArray());
		}

		public string DecryptData(string encryptedtext)
		{
			byte[] encryptedBytes = Convert.FromBase64String(encryptedtext);
			MemoryStream memoryStream = new MemoryStream();
			CryptoStream cryptoStream = new CryptoStream(memoryStream, TripleDes.CreateDecryptor(), CryptoStreamMode.Write);
			// An empty input skips the write, so it decrypts to an empty string.
			if (string.Compare(encryptedtext, "") > 0)
			{
				cryptoStream.Write(encryptedBytes, 0, encryptedBytes.Length);
				cryptoStream.FlushFinalBlock();
			}
			return Encoding.Unicode.GetString(memoryStream.ToArray());
		}
	}
}
