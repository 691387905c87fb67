// Stands in for Android.Graphics: colours, typefaces, drawables by resource id, and bitmaps that
// know only their size and a PNG's text comment (BitmapFactory reads them from the PNG's chunks;
// nothing is drawn).
using System;
using Android.Content.Res;

namespace Android.Graphics
{
    public struct Color
    {
        public Color(int r, int g, int b) { R = (byte)r; G = (byte)g; B = (byte)b; A = 255; }
        public byte R { get; }
        public byte G { get; }
        public byte B { get; }
        public byte A { get; }
    }

    public class Typeface : Java.Lang.Object
    {
        /// <summary>
        /// Neither argument is read and no asset is opened, so a missing font still gives a
        /// typeface here. Android throws when the font asset is not found.
        /// </summary>
        public static Typeface CreateFromAsset(AssetManager mgr, string path) => new Typeface();
    }

    public class Bitmap : Java.Lang.Object
    {
        readonly int allocation;

        internal Bitmap(int width, int height)
        {
            Width = width;
            Height = height;
            allocation = width * height * 4;
        }

        public int Width { get; internal set; }
        public int Height { get; internal set; }
        internal string comment;
        public bool IsRecycled { get; private set; }
        public int AllocationByteCount => allocation;
        public Config GetConfig() => Config.Argb8888;
        public void Recycle() => IsRecycled = true;

        public sealed class Config : Java.Lang.Object
        {
            Config() { }
            public static Config Argb8888 { get; } = new Config();
            public static Config Rgb565 { get; } = new Config();
            public static Config Argb4444 { get; } = new Config();
            public static Config Alpha8 { get; } = new Config();
        }
    }

    public static class BitmapFactory
    {
        public class Options : Java.Lang.Object
        {
            public int OutWidth { get; set; }
            public int OutHeight { get; set; }
            public int InSampleSize { get; set; } = 1;
            public bool InJustDecodeBounds { get; set; }
            public Bitmap InBitmap { get; set; }
            public bool InMutable { get; set; }
        }

        public static Bitmap DecodeByteArray(byte[] data, int offset, int length, Options opts)
        {
            // A PNG: the 8-byte signature, then the IHDR chunk with width and height (big-endian).
            if (length < 24 || data[offset + 1] != 'P' || data[offset + 2] != 'N' || data[offset + 3] != 'G')
            {
                opts.OutWidth = opts.OutHeight = -1;
                return null;
            }
            int BigEndian(int at) => data[at] << 24 | data[at + 1] << 16 | data[at + 2] << 8 | data[at + 3];
            var sample = Math.Max(1, opts.InSampleSize);
            opts.OutWidth = BigEndian(offset + 16) / sample;
            opts.OutHeight = BigEndian(offset + 20) / sample;
            if (opts.InJustDecodeBounds) return null;
            string comment = null;
            for (int at = offset + 8; at + 8 <= offset + length; at += 12 + BigEndian(at))
                if (System.Text.Encoding.ASCII.GetString(data, at + 4, 4) == "tEXt")
                    comment = System.Text.Encoding.ASCII.GetString(data, at + 8, BigEndian(at)).Split('\0')[1];
            var reuse = opts.InBitmap;
            if (reuse == null) return new Bitmap(opts.OutWidth, opts.OutHeight) { comment = comment };
            if (reuse.IsRecycled || reuse.AllocationByteCount < opts.OutWidth * opts.OutHeight * 4)
                throw new ArgumentException("Problem decoding into existing bitmap");
            reuse.Width = opts.OutWidth;
            reuse.Height = opts.OutHeight;
            reuse.comment = comment;
            return reuse;
        }
    }
}

namespace Android.Graphics.Drawables
{
    public class Drawable : Java.Lang.Object
    {
        internal readonly int resource;
        internal Drawable(int resource) { this.resource = resource; }
        /// <summary>
        /// The bounds are dropped in this stub. Android's Drawable keeps them and gives them back
        /// from its Bounds.
        /// </summary>
        public void SetBounds(int left, int top, int right, int bottom) { }
    }
}
