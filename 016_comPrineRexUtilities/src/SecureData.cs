/*
 * Encrypts and decrypts strings with Rijndael in its default CBC mode, carrying ciphertext as
 * Base64 text. A 16-byte value derived from the password serves as both key and IV. The string
 * methods wrap UTF-8 and Base64 conversion around the byte methods, so DecryptData only reverses
 * text produced by EncryptData with the same password.
 */
using System;
using System.Text;
using System.IO;
using System.Security.Cryptography;

namespace com.PrineRex.Utilities
{
    public class SecureData
    {
        public SecureData()
        {
        }

        /// <summary>
        /// ISO10126 padding fills with random bytes, so encrypting the same text twice can give
        /// different Base64 output. Null passes through as null.
        /// </summary>
        public static string EncryptData(string data, string password)
        {
            if (data == null)
                return null;

            byte[] buffer = Encoding.UTF8.GetBytes(data);
            byte[] buffer2 = EncryptData(buffer, password, PaddingMode.ISO10126);
            return Convert.ToBase64String(buffer2);
        }

        public static string DecryptData(string data, string password)
        {
            if (data == null)
                return null;

            // Nothing here catches exceptions: invalid Base64 throws FormatException, and a wrong
            // password can throw CryptographicException or return garbled text.
            byte[] buffer = Convert.FromBase64String(data);
            byte[] buffer2 = DecryptData(buffer, password, PaddingMode.ISO10126);
            return Encoding.UTF8.GetString(buffer2, 0, buffer2.Length);
        }

        protected static byte[] EncryptData(byte[] data, string password, PaddingMode paddingMode)
        {
            // Create a rijandael object, with padd and password
            byte[] buffer = new byte[0x10];

            // Repeats the password three times and keeps the first 16 UTF-8 bytes. For example,
            // "abc" gives "abcabcabc", 9 bytes, leaving the last 7 bytes zero.
            byte[] passwordBytes = Encoding.UTF8.GetBytes(password + password + password);
            Buffer.BlockCopy(passwordBytes, 0, buffer, 0, Math.Min(passwordBytes.Length, buffer.Length));

			RijndaelManaged objectA = new RijndaelManaged();
            objectA.Padding = paddingMode;
            ICryptoTransform encryptor = objectA.CreateEncryptor(buffer, buffer);

            using (MemoryStream memoryStream = new MemoryStream())
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                {
                    cryptoStream.Write(data, 0, data.Length);
                    cryptoStream.FlushFinalBlock();
                    // Read after FlushFinalBlock so the padded last block is included.
                    return memoryStream.ToArray();
                }
            }
        }

        protected static byte[] DecryptData(byte[] data, string password, PaddingMode paddingMode)
        {
            // Create a rijandael object, with paddin and password
            byte[] buffer = new byte[0x10];
            byte[] passwordBytes = Encoding.UTF8.GetBytes(password + password + password);
            Buffer.BlockCopy(passwordBytes, 0, buffer, 0, Math.Min(passwordBytes.Length, buffer.Length));

            RijndaelManaged objectA = new RijndaelManaged();
            objectA.Padding = paddingMode;
            ICryptoTransform decryptor = objectA.CreateDecryptor(buffer, buffer);

            using (MemoryStream memoryStream = new MemoryStream(data))
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                {
                    // Plaintext is never longer than its ciphertext, so data.Length is enough
                    // room. The result is cut to the count that one Read returned.
                    byte[] buffer2 = new byte[data.Length];
                    int num = cryptoStream.Read(buffer2, 0, buffer2.Length);
                    if (num < buffer2.Length)
                    {
                        byte[] buffer3 = new byte[num];
                        Buffer.BlockCopy(buffer2, 0, buffer3, 0, num);
                        return buffer3;
                    }
                    return buffer2;
                }
            }
        }
    }
}
