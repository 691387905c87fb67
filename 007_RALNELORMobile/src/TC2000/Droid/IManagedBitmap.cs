/*
 * Declares a reference-counted holder for an Android Bitmap that can be retained, released,
 * recycled or given a new bitmap.
 */
using Android.Graphics;

namespace RALNELOR.Mobile.TC2000.Droid {

        interface IManagedBitmap
        {

            bool hasBmp();
            Bitmap getBitmap();
            void Recycle();

            IManagedBitmap retain();

            int References();

            void Release();

            void SetBitmap(Bitmap bmp);

        }


    }
