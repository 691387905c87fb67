/*
 * Feeds a ViewPager with onboarding pages. Image pages come from an OnboardCatalog, and the
 * adapter then appends an info page with HTML text and a final WelcomeView. The pager calls
 * InstantiateItem to build and attach each page's view and DestroyItem to detach it.
 * IsViewFromObject matches a view to its key because each view is its own key. The host must set
 * onWelcomeContinue before the last page is built.
 */
using System;
using Android.Support.V4.View;
using Android.Content;
using Android.Views;
using Android.Graphics;
using Android.Runtime;
using Android.Util;
using Android.Views.Animations;
using Android.Widget;
using Java.Interop;
using Android.Text;
using Android.Text.Method;
using UrlImageViewHelper;
using Android.Support.V4.App;

namespace RALNELOR.Mobile.TC2000.Droid.activities
{
    class OnboardingAdapter : PagerAdapter
    {
        Context _context;
        public OnboardCatalog catalog;
        LayoutInflater mLayoutInflater;

        /// <summary>
        /// Read only when the WelcomeView page is built, so a later change does not reach an
        /// existing view.
        /// </summary>
        public System.Action<string> onWelcomeContinue;

        public OnboardingAdapter(Context context,OnboardCatalog catalog)
        {
            this._context = context;
            this.catalog = catalog;
            mLayoutInflater = (LayoutInflater)context.GetSystemService(Context.LayoutInflaterService);

        }

        /// <summary>
        /// One more than the catalog size; with the built-in four pages this gives five positions,
        /// 0 to 4.
        /// </summary>
        public override int Count
        {
            get {
                return this.catalog.NumItems + 1;
            }
        }
        public override Java.Lang.Object InstantiateItem(ViewGroup container, int position)
        {
            // Positions 3 and 4 are tested before the catalog, so only positions 0 to 2 reach the
            // catalog indexer.
            if (position == 3)
            {
                View last = mLayoutInflater.Inflate(Resource.Layout.item_last,container,false);
                TextView text1 = last.FindViewById<TextView>(Resource.Id.text1);
                text1.Clickable = true;
                // Html.FromHtml turns the anchor tags into spans inside the text.
                text1.SetText(Html.FromHtml("This apps works better when used with <a href='http://www.charting.example/?fromAndroid=true'>TC2000 Software</a>"), TextView.BufferType.Spannable);

                TextView text2 = last.FindViewById<TextView>(Resource.Id.text2);
                text2.Clickable = true;
                text2.SetText(Html.FromHtml("Learn more at <a href='http://www.charting.example/?fromAndroid=true'>charting.example</a>"), TextView.BufferType.Spannable);

                container.AddView(last);
                return last;

            }else if (position == 4)
            {
                WelcomeView view = new WelcomeView(_context,null);
                // Adds the delegate held in the field at this moment; if the field is still null,
                // nothing is subscribed.
                view.onContinue += this.onWelcomeContinue;
                container.AddView(view);
                return view;
            }
            else
            {
                View pageView = mLayoutInflater.Inflate(Resource.Layout.item_vendor, container, false);
                ImageView image = pageView.FindViewById<ImageView>(Resource.Id.imgImage);
                image.SetImageResource(this.catalog[position].imageId);

                container.AddView(pageView);
                return pageView;
            }          
        }

        /// <summary>
        /// Assumes the container is the ViewPager, and removes the exact view object that
        /// InstantiateItem returned.
        /// </summary>
        public override void DestroyItem(View container, int position, Java.Lang.Object view)
        {
            ((ViewPager)(container)).RemoveView((View)view);
        }

        public override bool IsViewFromObject(View view, Java.Lang.Object @object)
        {
            // Reference equality works because InstantiateItem returns the added view itself as
            // the page key.
            return view == @object;
        }
    }

    public class OnboardingPage
    {
        public int imageId;
    }

    public class OnboardCatalog
    {
        OnboardingPage[] pages;
        public OnboardCatalog()
        {
            // Every catalog shares the one static array, since only the reference is assigned.
            this.pages = OnboardCatalog.builtInCatalog;
        }

        public OnboardingPage this[int i]
        {
            get
            {
                // An index outside 0 to NumItems − 1 throws IndexOutOfRangeException.
                return this.pages[i]; 
            }
        }

        public int NumItems
        {
            get
            {
                return this.pages.Length;
            }
        }

        static OnboardingPage[] builtInCatalog = new OnboardingPage[] {
            new OnboardingPage()
            {
               imageId=Resource.Drawable.wb_andro3
            },
            new OnboardingPage()
            {
                 imageId=Resource.Drawable.wb_andro2
            },
            new OnboardingPage()
            {
                 imageId=Resource.Drawable.wb_andro4
            },
            new OnboardingPage()
            {
                 imageId=Resource.Drawable.wb_andro1
            }

        };
    }

}
