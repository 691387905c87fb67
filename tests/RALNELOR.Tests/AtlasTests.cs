/*
 * Checks the Atlas pieces one at a time: a packet's frame is built and parsed back, and an AES key
 * is written and read back and still decrypts. An HMAC is checked against .NET's HMACSHA1, zipped
 * data is unzipped, and a long byte array is sent through RSA and back. Disconnecting is checked
 * with session fields set and read by reflection.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using RALNELOR.Mobile.Atlas;

namespace RALNELOR.Tests
{
    public class AtlasTests
    {
        /// <summary>
        /// A concrete socket that ignores incoming packets, so its instance methods can be called
        /// without a connection.
        /// </summary>
        class BareSocket : AtlasSocket
        {
            protected override void DataPackageIn(AtlasDP DP)
            {
            }
        }

        /// <summary>
        /// Seed 5 makes the 1000 bytes the same on every run.
        /// </summary>
        static byte[] LongInput()
        {
            byte[] b = new byte[1000];
            new Random(5).NextBytes(b);
            return b;
        }

        [Fact]
        public void AtlasDP_FrameRoundTrip()
        {
            AtlasDP dp = new AtlasDP(50, 3);
            dp.Data = new byte[] { 9, 8, 7 };
            byte[] frame = dp.SendArray();
            // 50 and 3 are the types, 3,0,0,0 is the data length 3 as a little-endian 32-bit
            // number, and 9,8,7 is the data.
            Assert.Equal(new byte[] { 50, 3, 3, 0, 0, 0, 9, 8, 7 }, frame);

            AtlasDP back = new AtlasDP();
            back.fromBytes(frame);
            Assert.Equal(50, back.MainType);
            Assert.Equal(3, back.SubType);
            Assert.Equal(dp.Data, back.Data);
        }

        [Fact]
        public void AESCrypt_KeyWrittenAndReadBack_Decrypts()
        {
            AESCrypt.AESKey key = new AESCrypt.AESKey();
            MemoryStream ms = new MemoryStream();
            key.Write(new BinaryWriter(ms));
            AESCrypt.AESKey read = new AESCrypt.AESKey(new BinaryReader(new MemoryStream(ms.ToArray())));

            byte[] plain = LongInput();
            byte[] enc = AESCrypt.Encrypt(plain, key);
            // The comparison starts after the first 16 bytes of the output.
            Assert.NotEqual(plain, enc.Skip(16).Take(plain.Length).ToArray());
            // Decrypting with the key that was read back shows that Write and the reader
            // constructor keep everything needed to decrypt.
            Assert.Equal(plain, AESCrypt.Decrypt(enc, read));
        }

        [Fact]
        public void Hash_HmacUsesTheKey()
        {
            byte[] data = LongInput();
            byte[] h = Hash.ComputeHashBytes(data, Hash.HashAlgorithmEnum.HMAC_SHA1, null, "session");
            // The expected hash uses the UTF-8 bytes of "session" as the key.
            Assert.Equal(new HMACSHA1(System.Text.Encoding.UTF8.GetBytes("session")).ComputeHash(data), h);
        }

        [Fact]
        public void Zipper_UnzipsWhatTheSocketZips()
        {
            byte[] data = LongInput();
            Assert.Equal(data, Zipper.UnzipToMS(AtlasSocket.ZipToMS(data).ToArray()).ToArray());
        }

        [Fact]
        public void LongArray_RsaRoundTripLongerThanOneBlock()
        {
            RSACrypt.RSAKey key = new RSACrypt(RSACrypt.LOCAL_KEY_SIZE).GenerateKey(RSACrypt.LOCAL_KEY_SIZE);
            RSACrypt pub = new RSACrypt(key.PublicKey, RSACrypt.LOCAL_KEY_SIZE);
            byte[] data = LongInput();

            byte[] enc = AtlasSocket.EncryptLongArray(data, pub);

            // The public key encrypts and the full key decrypts.
            Assert.Equal(data, new BareSocket().DecryptLongArray(enc, new RSACrypt(key, RSACrypt.LOCAL_KEY_SIZE)));
        }

        [Fact]
        public void Disconnect_DropsSessionKeysAndLastReceiveTime()
        {
            BareSocket client = new BareSocket();
            FieldInfo sharedKey = typeof(AtlasSocket).GetField("SharedKey", BindingFlags.NonPublic | BindingFlags.Instance);
            FieldInfo lastTime = typeof(AtlasSocket).GetField("mLastPacketReceiveTime", BindingFlags.NonPublic | BindingFlags.Instance);
            // what a finished handshake and a received packet leave behind
            sharedKey.SetValue(client, new AESCrypt.AESKey());
            lastTime.SetValue(client, DateTime.Now);

            client.onDisconnect();

            // False here shows the shared key is gone.
            Assert.False(client.IsSecureChannel());
            // The time is reset to zero ticks.
            Assert.Equal(new DateTime(0), lastTime.GetValue(client));
        }
    }
}
