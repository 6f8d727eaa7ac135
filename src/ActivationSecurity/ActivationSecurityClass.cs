/*
 * Encrypts strings with Triple DES under a key and IV set once in the constructor, and decrypts
 * them back. Both methods share those two fields, so only output made by Encrypt with the same
 * values round-trips through Decrypt. Text is handled as UTF-16 bytes, and ciphertext travels as
 * Base64.
 */
namespace ActivationSecurity
{
    using System;
    using System.IO;
    using System.Security.Cryptography;
    using System.Text;

    public class ActivationSecurityClass
    {
        /// <summary>
        /// Holds 24 bytes, a key length Triple DES accepts.
        /// </summary>
        private byte[] key;
        /// <summary>
        /// Holds 8 bytes, matching the Triple DES block size.
        /// </summary>
        private byte[] iv;

        public ActivationSecurityClass()
        {
            // Placeholder key material; replace with the deployment's own values.
            this.key = new byte[] { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0a, 0x0b, 0x0c, 0x0d, 0x0e, 0x0f, 0x10, 0x11, 0x12, 0x13, 0x14, 0x15, 0x16, 0x17, 0x18 };
            this.iv = new byte[] { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08 };
        }

        public string Decrypt(string EncryptedString)
        {
            // Throws FormatException when the input is not valid Base64.
            byte[] buffer = Convert.FromBase64String(EncryptedString);
            TripleDESCryptoServiceProvider tripledes = new TripleDESCryptoServiceProvider();
            ICryptoTransform cryptoTransform = tripledes.CreateDecryptor(this.key, this.iv);
            MemoryStream destination = new MemoryStream();
            CryptoStream stream = new CryptoStream(destination, cryptoTransform, CryptoStreamMode.Write);
            UnicodeEncoding encoding = new UnicodeEncoding();
            stream.Write(buffer, 0, buffer.Length);
            // Padding is checked and removed here, so a wrong key or altered ciphertext may throw
            // CryptographicException.
            stream.FlushFinalBlock();
            destination.Position = 0L;
            byte[] result = new byte[destination.Length];
            destination.Read(result, 0, (int) destination.Length);
            stream.Close();
            return encoding.GetString(result);
        }

        public string Encrypt(string plainText)
        {
            UnicodeEncoding encoding = new UnicodeEncoding();
            byte[] buffer = encoding.GetBytes(plainText);
            TripleDESCryptoServiceProvider tripledes = new TripleDESCryptoServiceProvider();
            ICryptoTransform cryptoTransform = tripledes.CreateEncryptor(this.key, this.iv);
            MemoryStream destination = new MemoryStream();
            CryptoStream stream = new CryptoStream(destination, cryptoTransform, CryptoStreamMode.Write);
            stream.Write(buffer, 0, buffer.Length);
            // Writes the padded final block, without which the output would lack its last block.
            // For example, 3 characters give 6 bytes, which are padded to 8.
            stream.FlushFinalBlock();
            destination.Position = 0L;
            byte[] inArray = new byte[destination.Length];
            destination.Read(inArray, 0, (int) destination.Length);
            stream.Close();
            return Convert.ToBase64String(inArray);
        }
    }
}
