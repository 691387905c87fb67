/*
 * Declares the callback that receives an ImageView, its loaded drawable, the source URL and
 * whether the image came from cache.
 */
using System;
using Android.Graphics.Drawables;
using Android.Widget;

namespace UrlImageViewHelper
{

    public interface IUrlImageViewCallback
    {
        void OnLoaded(ImageView imageView, Drawable loadedDrawable, String url, bool loadedFromCache);
    }
}
