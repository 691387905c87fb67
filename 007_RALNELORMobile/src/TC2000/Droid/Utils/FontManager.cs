/*
 * Loads typefaces from the app's assets, with a shortcut for the FONTAWESOME file under fonts/.
 * Each call builds a new Typeface from the given context.
 */
using Android.Graphics;
using Android.Content;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    public class FontManager
    {
        public static string ROOT = "fonts/";
        
        public static string FONTAWESOME = ROOT + "fa-regular-400.ttf";


        public static Typeface FontAwesomeRegular(Context context)
        {
            return getTypeface(context, FONTAWESOME);
        }

        public static Typeface getTypeface(Context context, string font)
        {
            return Typeface.CreateFromAsset(context.Assets, font);
        }

    }
}
