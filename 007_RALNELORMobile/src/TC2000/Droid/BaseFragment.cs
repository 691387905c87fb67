/*
 * Gives fragments the shared AppState and logger, both resolved from DIService.current when the
 * fragment is constructed, and access to the hosting activity as IFragmentRoot.
 */
using System.Diagnostics;

using Android.App;
using Android.OS;
using Android.Views;
using Android.Widget;

using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.Massive;

namespace RALNELOR.Mobile.TC2000.Droid
{
    abstract class BaseFragment : Fragment
    {
        protected AppState appState;
        protected DIService DIService = RALNELOR.Mobile.TC2000.Droid.DIService.current;
        protected RALNELOR.Mobile.Massive.ILog log;

        protected BaseFragment()
        {
            appState = DIService.Resolve<AppState>();
            log = RALNELOR.Mobile.TC2000.Droid.DIService.current.Resolve<RALNELOR.Mobile.Massive.ILog>();
        }

        /// <summary>
        /// Casts the host activity, so it returns null before the fragment is attached and throws
        /// InvalidCastException if the host does not implement IFragmentRoot.
        /// </summary>
        public IFragmentRoot RootActivity()
        {
            return (IFragmentRoot)Activity;
        }

        public RALNELOR.Mobile.Massive.ILog Log
        {
            get { return log; }
        }
    }
}
