/*
 * Computes SHA-1, SHA-256, HMAC-SHA1 or HMAC-SHA256 digests of text and compares them with
 * expected values. String input can be wrapped in a split salt, is UTF-8 encoded, and is then
 * hashed by an algorithm object chosen from the enum. String results are the Base64 of the digest
 * bytes. Every ComputeHash and VerifyHash overload ends in the byte-array ComputeHashBytes, so all
 * paths share one salting step and one algorithm choice.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace RALNELOR.Mobile.Atlas
{
    public class Hash
    {
        public enum HashAlgorithmEnum
        {
            SHA1 = 2,
            SHA256 = 3,
            HMAC_SHA1 = 6,
            HMAC_SHA256 = 7
        }

        /// <summary>
        /// The third argument becomes the HMAC key, not a salt. For the plain SHA members it has no
        /// effect on the result.
        /// </summary>
        public static string ComputeHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string password)
        {
            return ComputeHash(plainText, hashAlgorithm, null, password);
        }

        public static string ComputeHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm)
        {
            return ComputeHash(plainText, hashAlgorithm, null, null);
        }

        public static string ComputeHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string salt, string secretKey)
        {
            return Convert.ToBase64String(ComputeHashBytes(plainText, hashAlgorithm, salt, secretKey));
        }

        /// <summary>
        /// Salting happens here, before UTF-8 encoding, so the byte-array overload receives input
        /// that is already salted.
        /// </summary>
        public static byte[] ComputeHashBytes(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string salt, string secretKey)
        {
            plainText = addSalt(plainText, salt);
            return ComputeHashBytes(System.Text.Encoding.UTF8.GetBytes(plainText), hashAlgorithm, salt, secretKey);
        }

        public static byte[] ComputeHashBytes(byte[] bytes, Hash.HashAlgorithmEnum hashAlgorithm, string salt, string secretKey)
        {
            var alg = getAlgForEnum(hashAlgorithm, secretKey);
            return alg.ComputeHash(bytes);
        }

        /// <summary>
        /// Creates a new algorithm object on each call. A null key is replaced by a fixed built-in
        /// key, so HMAC calls that pass no key still get a consistent result. The SHA1 and SHA256
        /// cases ignore the key bytes, and any value outside the four named members throws.
        /// </summary>
        private static System.Security.Cryptography.HashAlgorithm getAlgForEnum(Hash.HashAlgorithmEnum hashalgorithm, string secretKey)
        {
            System.Text.UTF8Encoding encoding = new System.Text.UTF8Encoding();
            if (secretKey == null)
            {
                secretKey = "DEFAULT_SECRET_KEY_PLACEHOLDER";
            }
            byte[] keyBytes = encoding.GetBytes(secretKey);
            switch (hashalgorithm)
            {
                case Hash.HashAlgorithmEnum.SHA1:
                    return new SHA1Managed();
                case Hash.HashAlgorithmEnum.SHA256:
                    return new SHA256Managed();
                case Hash.HashAlgorithmEnum.HMAC_SHA1:
                    return new HMACSHA1(keyBytes);
                case Hash.HashAlgorithmEnum.HMAC_SHA256:
                    return new HMACSHA256(keyBytes);
                default:
                    throw new System.Exception("Uknown hashAlgorith:" + hashalgorithm);
            }
        }

        /// <summary>
        /// Recomputes the Base64 digest and compares the strings exactly, so the stored value must
        /// come from the same algorithm, key and salt.
        /// </summary>
        public static bool VerifyHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string hashValue, string secretKey)
        {
            return Hash.ComputeHash(plainText, hashAlgorithm, null, secretKey) == hashValue;
        }

        public static bool VerifyHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string hashValue)
        {
            return Hash.ComputeHash(plainText, hashAlgorithm, null, null) == hashValue;
        }

        public static bool VerifyHash(string plainText, Hash.HashAlgorithmEnum hashAlgorithm, string hashValue, string salt, string secretKey)
        {
            return Hash.ComputeHash(plainText, hashAlgorithm, salt, secretKey) == hashValue;
        }

        /// <summary>
        /// Splits the salt at its midpoint and puts the halves around the text; for an odd length,
        /// the extra character goes to the end. Example: salt "abcde" and text "pw" give "ab" +
        /// "pw" + "cde" = "abpwcde". A null salt returns the text unchanged.
        /// </summary>
        private static string addSalt(string plaintext, string salt)
        {
            if (salt != null)
            {
                int half = salt.Length / 2;
                string saltStart = salt.Substring(0, half);
                string saltEnd = salt.Substring(half);
                StringBuilder stringBuilder = new StringBuilder();
                stringBuilder.Append(saltStart);
                stringBuilder.Append(plaintext);
                stringBuilder.Append(saltEnd);
                return stringBuilder.ToString();
            }
            return plaintext;
        }
    }
}
