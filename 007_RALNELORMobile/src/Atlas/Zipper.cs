/*
 * Reads and writes the binary formats for ID lists and ID-to-value maps, and gzips bytes and
 * strings. Each list or map starts with an Int32 count. A count of -1 marks a compact form: the
 * real count follows, and each ID is stored as a 7-bit encoded gap from the previous ID. Otherwise
 * each ID is a plain Int32. The writer picks the form, the readers accept both, and the gzip
 * helpers convert between byte arrays, MemoryStreams and Base64 text.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.IO.Compression;

namespace RALNELOR.Mobile.Atlas
{
    public class Zipper
    {
        /// <summary>
        /// Adds entries to Data, each an ID followed by a float. In the compact form IDs are
        /// running sums of the gaps, so gaps 5, 7, 1 give IDs 5, 12, 13. An ID already present has
        /// its value overwritten.
        /// </summary>
        public static void ReadHashOfValues(BinaryReader aDP, Dictionary<int, float> Data)
        {
            int i;
            int ColCount;
            ColCount = aDP.ReadInt32();
            if (ColCount == -1)
            {
                int Key = 0;
                ColCount = aDP.ReadInt32();
                for (i = 1; i <= ColCount; i++)
                {
                    Key += Read7BitEncoded(aDP);
                    Data[Key] = aDP.ReadSingle();
                }
            }
            else
            {
                for (i = 1; i <= ColCount; i++)
                {
                    Data[aDP.ReadInt32()] = aDP.ReadSingle();
                }
            }

        }
        /// <summary>
        /// Same layout as ReadHashOfValues with one rank byte after each float. A rank of 255 means
        /// no rank: Ranks is left untouched for that ID, while Data still gets the value.
        /// </summary>
        public static void ReadHashOfValuesWithRank(BinaryReader aDP, Dictionary<int, float> Data, Dictionary<int, byte> Ranks)
        {
            int i;
            int ColCount;
            int _Key;
            byte bRank;
            
            ColCount = aDP.ReadInt32();
            if (ColCount == -1)
            {
                int Key = 0;
                ColCount = aDP.ReadInt32();
                for (i = 1; i <= ColCount; i++)
                {
                    Key += Read7BitEncoded(aDP);
                    Data[Key] = aDP.ReadSingle();
                    bRank = aDP.ReadByte();
                    if (bRank != 255)
                        Ranks[Key]= bRank;
                }
            }
            else
            {
                for (i = 1; i <= ColCount; i++)
                {
                    _Key = aDP.ReadInt32();
                    Data[_Key] = aDP.ReadSingle();
                    bRank = aDP.ReadByte();
                    if (bRank != 255)
                        Ranks[_Key] = bRank;
                }
            }

        }

        /// <summary>
        /// Uses the compact form only when MaxVersion is positive and there are more than 10 IDs;
        /// otherwise it writes the count and plain Int32 IDs. Example: a sorted list starting 5,
        /// 12, 13 stores gaps 5, 7, 1.
        /// </summary>
        public static void WriteBFCIDsToStream(BinaryWriter aDP, List<int> BFCIDs, int MaxVersion)
        {
            if (MaxVersion > 0 && BFCIDs.Count > 10)
            {
                // Sorts the caller's list in place, which keeps every gap non-negative; duplicate
                // IDs give a gap of 0. A negative first ID makes Write7BitEncoded throw.
                BFCIDs.Sort();
                int numPrev = 0;
                aDP.Write(-1);
                aDP.Write(BFCIDs.Count);
                foreach (int bfcid in BFCIDs)
                {
                    Write7BitEncoded(bfcid - numPrev, aDP);
                    numPrev = bfcid;
                }
            }
            else
            {
                aDP.Write(BFCIDs.Count);
                foreach (int bfcid in BFCIDs)
                {
                    aDP.Write(bfcid);
                }
            }
        }

        /// <summary>
        /// Appends to Target only when ms still has unread bytes, so an exhausted stream leaves
        /// Target unchanged. The check only works if dp reads from ms.
        /// </summary>
        public static void ReadBFCIDsFromStream(BinaryReader dp, MemoryStream ms, List<int> Target)
        {
            if (ms.Position < ms.Length)
            {
                int ColCount = dp.ReadInt32();
                if (ColCount == -1)
                {
                    ColCount = dp.ReadInt32();
                    int Key = 0;
                    for (int i = 1; i <= ColCount; i++)
                    {
                        Key += Read7BitEncoded(dp);
                        Target.Add(Key);
                    }
                }
                else
                {
                    for (int i = 1; i <= ColCount; i++)
                    {
                        Target.Add(dp.ReadInt32());
                    }
                }
            }
        }

        /// <summary>
        /// Decodes a little-endian base-128 integer: each byte adds its low 7 bits at the next
        /// 7-bit position, and a set high bit means another byte follows. Example: bytes 0xAC, 0x02
        /// give 44 + 2×128 = 300. A sixth byte would start at shift 35, which throws.
        /// </summary>
        public static int Read7BitEncoded(BinaryReader source)
        {
            byte _currentByte = 0;
            int value = 0;
            int shift = 0;
            do
            {
                if (shift == 35)
                {
                    throw new Exception("Format_Bad7BitInt32");
                }
                _currentByte = source.ReadByte();
                value |= (_currentByte & 127) << shift;
                shift += 7;
            }
            while ((_currentByte & 128) != 0);
            return value;
        }

        /// <summary>
        /// Same decoding from an array. Pos is advanced past the bytes read, and reading past the
        /// end of source throws.
        /// </summary>
        public static int Read7BitEncoded(byte[] source,ref int Pos)
        {
            byte _currentByte = 0;
            int value = 0;
            int shift = 0;
            do
            {
                if (shift == 35)
                {
                    throw new Exception("Format_Bad7BitInt32");
                }
                _currentByte = source[Pos];
                Pos = Pos + 1;
                value |= (_currentByte & 127) << shift;
                shift += 7;
            }
            while ((_currentByte & 128) != 0);
            return value;
        }

        /// <summary>
        /// Writes the low 7 bits with the high bit set while 128 or more remains, then the last
        /// byte plain. Example: 300 | 128 masked to a byte is 0xAC, then 300 &gt;&gt; 7 = 2 is
        /// written as 0x02. Negative values throw in Convert.ToUInt32.
        /// </summary>
        public static void Write7BitEncoded(int Value, BinaryWriter dest)
        {
            uint v = Convert.ToUInt32(Value);
            while (v >= 128)
            {
                dest.Write(Convert.ToByte(255 & (v | 128)));
                v = v >> 7;
            }
            dest.Write(Convert.ToByte(v));
        }

        public static MemoryStream UnzipToMS(byte[] Data)
        {
            return (UnzipToMS(Data,false));
        }

        /// <summary>
        /// A null input returns an empty stream. Decompresses in 10000-byte chunks. When
        /// ThrowErrors is false, any failure is swallowed and whatever was decompressed so far is
        /// returned. The result is rewound to position 0 either way.
        /// </summary>
        public static MemoryStream UnzipToMS(byte[] Data,bool ThrowErrors)
        {
            MemoryStream mout = new MemoryStream();
            if (Data == null)
                return mout;

            try
            {
                using (MemoryStream m = new MemoryStream(Data))
                {
                    using (GZipStream gzs = new GZipStream(m, CompressionMode.Decompress, true))
                    {
                        int read = 0;
                        byte[] buffer = new byte[10000];
                        read = gzs.Read(buffer, 0, 10000);
                        while (read > 0)
                        {
                            mout.Write(buffer, 0, read);
                            read = 0;
                            read = gzs.Read(buffer, 0, 10000);
                        }
                    }
                }
            }
            catch (Exception) {
                if (ThrowErrors)
                    throw;
            }
            mout.Position = 0;
            return mout;
        }

        public static MemoryStream ZipToMS(byte[] Data)
        {
            MemoryStream mout = new MemoryStream();
            try
            {
                // leaveOpen keeps mout usable after the GZipStream is disposed, and that disposal
                // writes the gzip trailer, so mout is only read after this block. Failures are
                // swallowed and leave mout empty or partial.
                using (GZipStream gzs = new GZipStream(mout, CompressionMode.Compress, true))
                {
                    gzs.Write(Data, 0, Data.Length);
                    gzs.Flush();
                }
            }
            catch (Exception)
            {
            }
            mout.Position = 0;
            return mout;
        }

        public static byte[] ZipData(byte[] dat)
        {
            using (var compressedStream = new MemoryStream())
            {
                using (var zipStream = new GZipStream(compressedStream, CompressionMode.Compress, true))
                {
                    zipStream.Write(dat, 0, dat.Length);
                }
                // ToArray runs after the GZipStream is disposed, so the trailer is included.
                return compressedStream.ToArray();
            }
        }


        /// <summary>
        /// BinaryWriter prefixes the string with its 7-bit encoded length before compression;
        /// UnZipStringFromBase64 relies on that prefix.
        /// </summary>
        public static string ZipStringToBase64(string Source)
        {
            using (MemoryStream m = new MemoryStream())
            {
                using (BinaryWriter writer = new BinaryWriter(m))
                {
                    writer.Write(Source);
                    using (MemoryStream cs = ZipToMS(m.ToArray()))
                    {
                        return Convert.ToBase64String(cs.ToArray());
                    }
                }
            }
        }

        /// <summary>
        /// Invalid Base64 throws. Gzip errors are swallowed by UnzipToMS, so corrupt data reaches
        /// ReadString as an empty or partial stream, and ReadString throws on an empty one.
        /// </summary>
        public static string UnZipStringFromBase64(string Source)
        {
            using (MemoryStream deCompressedStream = UnzipToMS(Convert.FromBase64String(Source)))
            {
                using (MemoryStream m = new MemoryStream(deCompressedStream.ToArray()))
                {
                    using (BinaryReader reader = new BinaryReader(m))
                    {
                        return reader.ReadString();
                    }
                }
            }
        }
    }
}
