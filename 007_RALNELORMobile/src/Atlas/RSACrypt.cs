/*
 * Wraps one RSACryptoServiceProvider that is either freshly generated or loaded from XML key text,
 * and encrypts or decrypts single blocks with OAEP padding. RSAKey carries the XML public and
 * private forms: GetKey exports them and the key-taking constructors import them.
 */
using System.Security.Cryptography;

namespace RALNELOR.Mobile.Atlas
{
    public class RSACrypt
    {
        internal const int SERVER_KEY_SIZE = 3072;
        internal const int LOCAL_KEY_SIZE = 1024;
        RSACryptoServiceProvider oRSA;

        internal RSACrypt(int KeySize)
        {
            oRSA = new RSACryptoServiceProvider(KeySize);
        }

        /// <summary>
        /// The imported key replaces the one the size argument would set up, so the XML key's own
        /// size governs.
        /// </summary>
        internal RSACrypt(string aPublicKey, int KeySize)
        {
            oRSA = new RSACryptoServiceProvider(KeySize);
            oRSA.FromXmlString(aPublicKey);
        }

        /// <summary>
        /// Loads the private XML when present, which also carries the public values. Otherwise it
        /// loads only the public key, and Decrypt then throws.
        /// </summary>
        internal RSACrypt(RSAKey aKey, int KeySize)
        {
            oRSA = new RSACryptoServiceProvider(KeySize);
            if(!string.IsNullOrEmpty(aKey.PrivateKey))
                oRSA.FromXmlString(aKey.PrivateKey);
            else oRSA.FromXmlString(aKey.PublicKey);
        }

        internal RSAKey GetKey()
        {
            RSAKey Key = new RSAKey();
            Key.PrivateKey = oRSA.ToXmlString(true);
            Key.PublicKey = oRSA.ToXmlString(false);
            return Key;
        }

        /// <summary>
        /// Makes a separate provider, so the returned pair is unrelated to this instance's own key.
        /// </summary>
        internal RSAKey GenerateKey(int Size)
        {
            RSACryptoServiceProvider rsaP = new RSACryptoServiceProvider(Size);
            RSAKey Key = new RSAKey();
            Key.PublicKey = rsaP.ToXmlString(false);
            Key.PrivateKey = rsaP.ToXmlString(true);
            return Key;
        }

        /// <summary>
        /// OAEP with SHA-1 limits each call to the key length in bytes minus 42: 384 − 42 = 342
        /// bytes for SERVER_KEY_SIZE and 128 − 42 = 86 for LOCAL_KEY_SIZE.
        /// </summary>
        public byte[] Encrypt(byte[] Dat)
        {
            return oRSA.Encrypt(Dat, true);
        }

        public byte[] Decrypt(byte[] Dat)
        {
            return oRSA.Decrypt(Dat, true);
        }

        public class RSAKey
        {
            internal string PublicKey;
            internal string PrivateKey;
        }
    }
}
