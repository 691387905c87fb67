/*
 * Encrypts login text with AES and returns Base64 text. The AES key and IV are derived by PBKDF2
 * from a fixed password and a salt built from a fixed string. Because every input to the
 * derivation is fixed, the same plaintext always yields the same output.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Security.Cryptography;

namespace RALNELOR.Mobile.Atlas
{
    class LoginEncrypt
    {
        static string SaltSource="SALT_SOURCE_PLACEHOLDER";
        static string Password = "PASSWORD_PLACEHOLDER";
        /// <summary>
        /// Encrypts twice: the Base64 result of the first pass is UTF-8 encoded, encrypted again
        /// and Base64 encoded.
        /// </summary>
        public static string EncryptLogin(string aPlainText)
        {
            return ToEBytes(ToEBytes(aPlainText));
        }
        public static string ToEBytes(string data)
        {
            return Convert.ToBase64String(ToEBytes(Encoding.UTF8.GetBytes(data)));
        }
        #region blowfish

        /// <summary>
        /// Drops the first character, upper-cases the rest and reverses its UTF-8 bytes; for
        /// example, "xabc" becomes the bytes of "CBA".
        /// </summary>
        static byte[] Salt()
        {
            var salt = Encoding.UTF8.GetBytes(SaltSource.Substring(1).ToUpper());
            Array.Reverse(salt);
            return salt;
        }

        public static byte[] ToEBytes(byte[] data)
        {
            var aes = new AesManaged();
            var keyGenerator = new Rfc2898DeriveBytes(Password, Salt());
            // For AesManaged the first legal ranges give a 128-bit block and a 256-bit key.
            aes.BlockSize = aes.LegalBlockSizes[0].MaxSize;
            aes.KeySize = aes.LegalKeySizes[0].MaxSize;
            // NB: Size is expressed in bits here
            aes.Key = keyGenerator.GetBytes(aes.KeySize / 8);
            // The IV is the 16 bytes that follow the 32 key bytes from the same generator, so
            // swapping these two steps changes both values.
            aes.IV = keyGenerator.GetBytes(aes.BlockSize / 8);
            System.Security.Cryptography.ICryptoTransform encryptor = aes.CreateEncryptor();
            MemoryStream ms = new MemoryStream();
            CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write);
            cs.Write(data, 0, data.Length);

            cs.Flush();
            // Close writes the final padded block; calling ToArray before it would lose the last
            // block.
            cs.Close();

            return ms.ToArray();
        }
        #endregion
    }
}
