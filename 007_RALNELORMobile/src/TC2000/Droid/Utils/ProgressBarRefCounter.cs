/*
 * Keeps one progress bar visible while any show call lacks a matching hide.
 */
using System;
using Android.Views;
using Android.Widget;
using static System.Math;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
	class ProgressBarRefCounter
	{
		ProgressBar progress;
		int _ref;

		public ProgressBarRefCounter(ProgressBar pb)
		{
			_ref = 0;
			progress = pb;
		}

		public void show()
		{
			_ref++;
			progress.Visibility = ViewStates.Visible;
		}

		public void hide()
		{
			_ref--;

			// Clamping at zero stops extra hides from building a debt that later shows would have
			// to repay.
			_ref = Max(_ref, 0);

			if (_ref == 0)
				progress.Visibility = ViewStates.Gone;
		}
	}
}
