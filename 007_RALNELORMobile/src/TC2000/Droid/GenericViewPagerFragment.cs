/*
 * Wraps a view-building delegate in a support-library fragment: OnCreateView runs the base method,
 * then returns whatever view the delegate builds from the inflater, container and saved state.
 */
using Android.Views;
using Android.OS;
using Android.Support.V4.App;
using System;
namespace RALNELOR.Mobile.TC2000.Droid
{
		public class GenericViewPagerFragment : Fragment
		{
				Func<LayoutInflater, ViewGroup, Bundle, View> _view;

				public GenericViewPagerFragment(Func<LayoutInflater, ViewGroup, Bundle, View> view)
				{
						_view = view;
				}

				public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
				{
						base.OnCreateView(inflater, container, savedInstanceState);
						return _view(inflater, container, savedInstanceState);
				}
		}
}
