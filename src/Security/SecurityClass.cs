/*
 * Encrypts and decrypts strings with TripleDES, using one key and IV that the constructor sets and
 * every method shares. Encrypt turns text into UTF-16 bytes, encrypts them and returns Base64.
 * Decrypt undoes each of those steps, and DecryptAsArray stops before the text step and returns
 * the raw bytes. GetSafeXMLFile reads a file and passes the text inside five connection elements
 * through Decrypt. Those elements must therefore already hold Encrypt output made with the same
 * key and IV.
 */
namespace Security
{
    public class SecurityClass
    {
        /// <summary>
        /// The key and IV are set only in the constructor and reused by every encrypt and decrypt
        /// call, so ciphertext can be read back only by an instance built with the same values.
        /// </summary>
        private byte[] key;
        private byte[] iv;

        /// <summary>
        /// TripleDES accepts a 16- or 24-byte key and an 8-byte IV; CreateEncryptor and
        /// CreateDecryptor throw on other lengths, so the fixed strings must keep those lengths as
        /// ASCII bytes.
        /// </summary>
        public SecurityClass()
        {
            SecurityClass keyTarget = this;
            byte[] ivBytes;
            byte[] keyBytes = System.Text.Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_24_BYTES");
            keyTarget.key = keyBytes;
            SecurityClass ivTarget = this;
            ivBytes = System.Text.Encoding.ASCII.GetBytes("IV_PLACE");
            ivTarget.iv = ivBytes;
        }

        public string Encrypt(string plainText)
        {
            System.Security.Cryptography.ICryptoTransform transform;
            System.Security.Cryptography.CryptoStream cryptoStream;
            System.IO.MemoryStream memoryStream;
            byte[] inputBytes, outputBytes;
            System.Security.Cryptography.TripleDESCryptoServiceProvider provider;
            System.Text.UnicodeEncoding unicode;
            unicode = new System.Text.UnicodeEncoding();
            // UnicodeEncoding is UTF-16, two bytes per character, and Decrypt must use the same
            // encoding to get the text back.
            inputBytes = unicode.GetBytes(plainText);
            provider = new System.Security.Cryptography.TripleDESCryptoServiceProvider();
            transform = provider.CreateEncryptor(this.key, iv);
            memoryStream = new System.IO.MemoryStream();
            cryptoStream = new System.Security.Cryptography.CryptoStream(memoryStream, transform, System.Security.Cryptography.CryptoStreamMode.Write);
            cryptoStream.Write(inputBytes, 0, inputBytes.Length);
            // FlushFinalBlock adds the default PKCS7 padding up to the 8-byte block size. For
            // example, "ab" is 4 bytes, pads to 8, encrypts to 8 bytes and becomes 12 Base64
            // characters, and even an empty string yields one full 8-byte block.
            cryptoStream.FlushFinalBlock();
            memoryStream.Position = 0L;
            // The array size works out to exactly memoryStream.Length.
            outputBytes = new byte[(int)(memoryStream.Length - 1L) + 1];
            memoryStream.Read(outputBytes, 0, checked((int)memoryStream.Length));
            cryptoStream.Close();
            // Closing cryptoStream also closes memoryStream, which is why the bytes are read out
            // before the close.
            return System.Convert.ToBase64String(outputBytes);
        }

        public string Decrypt(string EncryptedString)
        {
            System.Security.Cryptography.ICryptoTransform transform;
            System.Security.Cryptography.CryptoStream cryptoStream;
            System.IO.MemoryStream memoryStream;
            byte[] inputBytes;
            // Input that is not valid Base64 throws FormatException here, before any decryption.
            inputBytes = System.Convert.FromBase64String(EncryptedString);
            byte[] outputBytes;
            System.Security.Cryptography.TripleDESCryptoServiceProvider provider;
            System.Text.UnicodeEncoding unicode;
            provider = new System.Security.Cryptography.TripleDESCryptoServiceProvider();
            transform = provider.CreateDecryptor(this.key, iv);
            memoryStream = new System.IO.MemoryStream();
            cryptoStream = new System.Security.Cryptography.CryptoStream(memoryStream, transform, System.Security.Cryptography.CryptoStreamMode.Write);
            unicode = new System.Text.UnicodeEncoding();
            cryptoStream.Write(inputBytes, 0, inputBytes.Length);
            // In decrypt mode, FlushFinalBlock checks and strips the padding, so memoryStream
            // holds only the original plaintext bytes.
            cryptoStream.FlushFinalBlock();
            memoryStream.Position = 0L;
            outputBytes = new byte[(int)(memoryStream.Length - 1L) + 1];
            memoryStream.Read(outputBytes, 0, checked((int)memoryStream.Length));
            cryptoStream.Close();
            // Interprets the bytes as UTF-16, matching the encoding Encrypt used.
            return unicode.GetString(outputBytes);
        }

        /// <summary>
        /// Same steps as Decrypt, but returns the decrypted bytes without turning them into a
        /// string.
        /// </summary>
        public byte[] DecryptAsArray(string EncryptedString)
        {
            System.Security.Cryptography.ICryptoTransform transform;
            System.Security.Cryptography.CryptoStream cryptoStream;
            System.IO.MemoryStream memoryStream;
            byte[] inputBytes;
            inputBytes = System.Convert.FromBase64String(EncryptedString);
            byte[] outputBytes;
            System.Security.Cryptography.TripleDESCryptoServiceProvider provider;
            System.Text.UnicodeEncoding unicode;
            provider = new System.Security.Cryptography.TripleDESCryptoServiceProvider();
            transform = provider.CreateDecryptor(this.key, iv);
            memoryStream = new System.IO.MemoryStream();
            cryptoStream = new System.Security.Cryptography.CryptoStream(memoryStream, transform, System.Security.Cryptography.CryptoStreamMode.Write);
            unicode = new System.Text.UnicodeEncoding();
            cryptoStream.Write(inputBytes, 0, inputBytes.Length);
            cryptoStream.FlushFinalBlock();
            memoryStream.Position = 0L;
            outputBytes = new byte[(int)(memoryStream.Length - 1L) + 1];
            memoryStream.Read(outputBytes, 0, checked((int)memoryStream.Length));
            cryptoStream.Close();
            return outputBytes;
        }

        /// <summary>
        /// Returns the file's text with the plaintext put back in place of the ciphertext inside
        /// every connectiondatabase, connectionserver, connectionport, connectionusername and
        /// connectionpassword element. The file itself is not changed.
        /// </summary>
        public string GetSafeXMLFile(string FileName)
        {
            int endPos;
            int startPos;
            System.IO.StreamReader reader = new System.IO.StreamReader(FileName);
            string content = reader.ReadToEnd();
            reader.Close();
            // InStr is 1-based and returns 0 when there is no match, which is what ends each loop.
            startPos = Microsoft.VisualBasic.Strings.InStr(1, content, "<connectiondatabase>");
            while (startPos != 0)
            {
                endPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "</connectiondatabase>");
                // Turns the 1-based position of '<' into the 0-based index just past the opening
                // tag. For "<connectionport>" (16 characters) found at 1-based position 1,
                // startPos becomes 1 + 15 = 16, the first character of the value.
                startPos = checked(startPos + (Microsoft.VisualBasic.Strings.Len("<connectiondatabase>") - 1));
                // endPos - 1 is the 0-based index of the closing tag, so the value runs from
                // startPos for endPos - 1 - startPos characters, and the tail is kept from the
                // closing tag onward. If the closing tag is missing, endPos is 0 and Substring
                // throws ArgumentOutOfRangeException.
                content = checked(content.Substring(0, startPos) + Decrypt(content.Substring(startPos, endPos - startPos - 1)) + content.Substring(endPos - 1));
                // Searching again from startPos starts inside the tag just handled, so the same
                // element is not found twice, even though the decrypted value may differ in length
                // from the ciphertext.
                startPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "<connectiondatabase>");
            }
            startPos = Microsoft.VisualBasic.Strings.InStr(1, content, "<connectionserver>");
            while (startPos != 0)
            {
                endPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "</connectionserver>");
                startPos = checked(startPos + (Microsoft.VisualBasic.Strings.Len("<connectionserver>") - 1));
                content = checked(content.Substring(0, startPos) + Decrypt(content.Substring(startPos, endPos - startPos - 1)) + content.Substring(endPos - 1));
                startPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "<connectionserver>");
            }
            startPos = Microsoft.VisualBasic.Strings.InStr(1, content, "<connectionport>");
            while (startPos != 0)
            {
                endPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "</connectionport>");
                startPos = checked(startPos + (Microsoft.VisualBasic.Strings.Len("<connectionport>") - 1));
                content = checked(content.Substring(0, startPos) + Decrypt(content.Substring(startPos, endPos - startPos - 1)) + content.Substring(endPos - 1));
                startPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "<connectionport>");
            }
            startPos = Microsoft.VisualBasic.Strings.InStr(1, content, "<connectionusername>");
            while (startPos != 0)
            {
                endPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "</connectionusername>");
                startPos = checked(startPos + (Microsoft.VisualBasic.Strings.Len("<connectionusername>") - 1));
                content = checked(content.Substring(0, startPos) + Decrypt(content.Substring(startPos, endPos - startPos - 1)) + content.Substring(endPos - 1));
                startPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "<connectionusername>");
            }
            startPos = Microsoft.VisualBasic.Strings.InStr(1, content, "<connectionpassword>");
            while (startPos != 0)
            {
                endPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "</connectionpassword>");
                startPos = checked(startPos + (Microsoft.VisualBasic.Strings.Len("<connectionpassword>") - 1));
                content = checked(content.Substring(0, startPos) + Decrypt(content.Substring(startPos, endPos - startPos - 1)) + content.Substring(endPos - 1));
                startPos = Microsoft.VisualBasic.Strings.InStr(startPos, content, "<connectionpassword>");
            }
            // Tags are matched as exact, case-sensitive text, so elements with attributes or other
            // spacing are left unchanged.
            return content;
        }
    }
}
