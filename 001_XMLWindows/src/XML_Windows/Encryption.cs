/*
 * Converts strings to and from Base64 text using AES. The key and IV both come from a passphrase,
 * built from a class-level constant plus a caller-supplied salt, which is run through PBKDF2
 * (Rfc2898DeriveBytes) with a fixed byte salt. Encrypt and Decrypt mirror each other step for
 * step, so text encrypted with a given salt decrypts only with that same salt.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace XML_Windows
{
    class Encryption
    {
        private static string EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER";

        public static string Encrypt(string clearText, string salt)
        {
            // The local shadows the static field; for example, salt "abc" yields the field's value
            // followed by "_abc".
            string EncryptionKey = XML_Windows.Encryption.EncryptionKey + "_" + salt;
            // UTF-16 bytes are used here, and Decrypt decodes with the same encoding.
            byte[] clearBytes = Encoding.Unicode.GetBytes(clearText);
            using (Aes encryptor = Aes.Create())
            {
                Rfc2898DeriveBytes pdb = new Rfc2898DeriveBytes(EncryptionKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"));
                // The key (32 bytes, AES-256) and the IV (16 bytes) are read from one derivation
                // stream in that order, so Decrypt must request them identically.
                encryptor.Key = pdb.GetBytes(32);
                encryptor.IV = pdb.GetBytes(16);
                encryptor.Padding = PaddingMode.PKCS7;
                using (MemoryStream ms = new MemoryStream())
                {
                    using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(clearBytes, 0, clearBytes.Length);
                        // Closing flushes the final padded block into ms before ToArray reads it.
                        cs.Close();
                    }
                    clearText = Convert.ToBase64String(ms.ToArray());
                }
            }
            return clearText;
        }

        public static string Decrypt(string cipherText, string salt)
        {
            // Surrounding whitespace from stored text is stripped before Base64 decoding.
            cipherText = cipherText.Trim();
            string EncryptionKey = XML_Windows.Encryption.EncryptionKey + "_" + salt;
            // Input that is not valid Base64 throws FormatException here, before any decryption.
            byte[] cipherBytes = Convert.FromBase64String(cipherText);
            using (Aes encryptor = Aes.Create())
            {
                Rfc2898DeriveBytes pdb = new Rfc2898DeriveBytes(EncryptionKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"));
                encryptor.Key = pdb.GetBytes(32);
                encryptor.IV = pdb.GetBytes(16);
                encryptor.Padding = PaddingMode.PKCS7;
                using (MemoryStream ms = new MemoryStream())
                {
                    using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(cipherBytes, 0, cipherBytes.Length);
                        // Closing applies the PKCS7 padding check, so a wrong salt or key can
                        // throw CryptographicException here.
                        cs.Close();
                    }
                    cipherText = Encoding.Unicode.GetString(ms.ToArray());
                }
            }
            return cipherText;
        }
    }
}
