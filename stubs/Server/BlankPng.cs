// Stand-in for the mobile web service's chart renderer: a chart image is a blank (white) PNG of the
// width and height asked for, its text comment naming the chart it stands for.
using System;
using System.IO;
using System.IO.Compression;
using System.Text;

namespace RALNELOR.Stubs.Server
{
    public static class BlankPng
    {
        static readonly uint[] crcTable = MakeTable();

        static uint[] MakeTable()
        {
            var t = new uint[256];
            for (uint n = 0; n < 256; n++)
            {
                uint c = n;
                for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320u ^ (c >> 1) : c >> 1;
                t[n] = c;
            }
            return t;
        }

        public static byte[] Make(int width, int height, string comment = null)
        {
            using (var ms = new MemoryStream())
            {
                ms.Write(new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, 0, 8);
                var ihdr = new byte[13];
                WriteBE(ihdr, 0, (uint)width);
                WriteBE(ihdr, 4, (uint)height);
                ihdr[8] = 8; // bit depth
                ihdr[9] = 0; // grayscale
                Chunk(ms, "IHDR", ihdr);
                if (comment != null) Chunk(ms, "tEXt", Encoding.ASCII.GetBytes("Comment\0" + comment));
                using (var raw = new MemoryStream())
                {
                    using (var z = new ZLibStream(raw, CompressionLevel.Optimal, true))
                    {
                        var row = new byte[width + 1];
                        for (int i = 1; i < row.Length; i++) row[i] = 255;
                        for (int y = 0; y < height; y++) z.Write(row, 0, row.Length);
                    }
                    Chunk(ms, "IDAT", raw.ToArray());
                }
                Chunk(ms, "IEND", new byte[0]);
                return ms.ToArray();
            }
        }

        static void Chunk(Stream s, string type, byte[] data)
        {
            var len = new byte[4];
            WriteBE(len, 0, (uint)data.Length);
            s.Write(len, 0, 4);
            var body = new byte[4 + data.Length];
            Encoding.ASCII.GetBytes(type, 0, 4, body, 0);
            Array.Copy(data, 0, body, 4, data.Length);
            s.Write(body, 0, body.Length);
            uint c = 0xFFFFFFFFu;
            foreach (var b in body) c = crcTable[(c ^ b) & 0xFF] ^ (c >> 8);
            var crc = new byte[4];
            WriteBE(crc, 0, c ^ 0xFFFFFFFFu);
            s.Write(crc, 0, 4);
        }

        static void WriteBE(byte[] b, int at, uint v)
        {
            b[at] = (byte)(v >> 24); b[at + 1] = (byte)(v >> 16); b[at + 2] = (byte)(v >> 8); b[at + 3] = (byte)v;
        }
    }
}
