/*
 * Builds a login package for a key exchange. It creates a local 1024-bit RSA key pair and writes
 * the local public key, followed by a true flag, into a binary payload. That payload is then
 * encrypted with the server's public key. The returned LoginPack keeps the server key text, the
 * local key pair and the encrypted bytes.
 */
using System;
using Newtonsoft.Json;
using System.Net.Http;
using System.IO;
using System.Security.Principal;
using System.Linq;

namespace RALNELOR.Mobile.Atlas
{
    public class SecureKeyManager
    {
        static internal LoginPack GetLoginPack(AtlasSocket.eSecureKey aKey)
        {
            return CreateLoginPack(AtlasSocket.GetSecureKey(aKey));
        }
        static LoginPack CreateLoginPack(string aFullKey)
        {
            LoginPack lp = new LoginPack();
            lp.aRemoteRSAPublicKey = aFullKey;
            lp.CreateKey();
            while (lp.MyRSAKey == null)
            {
                System.Threading.Thread.Sleep(20);
            }
            // The server key text is imported as XML into a provider created at the 3072-bit size.
            RSACrypt rp = new RSACrypt(lp.aRemoteRSAPublicKey, RSACrypt.SERVER_KEY_SIZE);
            byte[] openBy;
            using (MemoryStream m = new MemoryStream())
            {
                using (BinaryWriter writer = new BinaryWriter(m))
                {
                    // BinaryWriter stores the XML string with a 7-bit length prefix and then the
                    // flag as one byte, so the payload reads back with ReadString followed by
                    // ReadBoolean.
                    writer.Write(lp.MyRSAKey.PublicKey);
                    writer.Write(true);
                    openBy = m.ToArray();
                    lp.Data = AtlasSocket.EncryptLongArray(openBy, rp);
                }
            }
            return lp;
        }

        internal class LoginPack
        {
            public string aRemoteRSAPublicKey;
            public RSACrypt.RSAKey MyRSAKey;
            public byte[] Data;
            public void CreateKey()
            {
                // The RSACrypt instance only serves to call GenerateKey, which makes its own
                // 1024-bit pair.
                RSACrypt rp = new RSACrypt(RSACrypt.LOCAL_KEY_SIZE);
                MyRSAKey = rp.GenerateKey(RSACrypt.LOCAL_KEY_SIZE);
            }

            void KeyComplete(RSACrypt.RSAKey aKey)
            {
                MyRSAKey = aKey;
            }
        }
    }
}
