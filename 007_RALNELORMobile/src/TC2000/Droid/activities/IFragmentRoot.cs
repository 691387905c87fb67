/*
 * Declares what a fragment expects from its hosting activity: progress and toolbar visibility, an
 * offline notice, titles, toasts, keyed right-side action buttons and fragment navigation.
 */
using Android.App;
using System;

namespace RALNELOR.Mobile.TC2000.Droid.activities
{
	interface IFragmentRoot
    {
        void showProgress();
        void hideProgress();
        void hideToolbar();
        void showToolbar();
        void netWorkOffline();
        bool isRootReady { get; }
		void setTitle(string main, string subTitle);
		void setTitle(string main);
		void Toast(string msg);

        void ShowRightActionButton(string key,string label, Action clicked, int resource);
        void ClearRightActionButtons();

        void showFragment(Fragment f);
        /// <summary>
        /// The overload without a flag leaves history handling to the implementer.
        /// </summary>
        void showFragment(Fragment f,bool addToHistory);
    }
}
