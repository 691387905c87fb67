using System;
using System.IO;
using System.Security.Cryptography;

namespace RALNELOR.Mobile.Atlas
{
    /// <summary>
    /// AES-CBC with PKCS7 padding; each message carries its own random IV in front of the cipher text.
    /// </summary>
    public class AESCrypt
    {
        const int IV_SIZE = 16;

        public static byte[] Encrypt(byte[] bytes, AESKey key)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = key.Key;
                byte[] iv = RandomNumberGenerator.GetBytes(IV_SIZE);
                byte[] enc = aes.EncryptCbc(bytes, iv, PaddingMode.PKCS7);
                byte[] ret = new byte[IV_SIZE + enc.Length];
                Buffer.BlockCopy(iv, 0, ret, 0, IV_SIZE);
                Buffer.BlockCopy(enc, 0, ret, IV_SIZE, enc.Length);
                return ret;
            }
        }

        public static byte[] Decrypt(byte[] bytes, AESKey key)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = key.Key;
                return aes.DecryptCbc(bytes.AsSpan(IV_SIZE), bytes.AsSpan(0, IV_SIZE), PaddingMode.PKCS7);
            }
        }

        /// <summary>
        /// On the wire: key length (Int32), key bytes.
        /// </summary>
        public class AESKey
        {
            internal byte[] Key;

            /// <summary>
            /// A new random 256-bit key.
            /// </summary>
            public AESKey()
            {
                Key = RandomNumberGenerator.GetBytes(32);
            }

            public AESKey(BinaryReader r)
            {
                Key = r.ReadBytes(r.ReadInt32());
            }

            public void Write(BinaryWriter w)
            {
                w.Write(Key.Length);
                w.Write(Key);
            }
        }
    }
}
