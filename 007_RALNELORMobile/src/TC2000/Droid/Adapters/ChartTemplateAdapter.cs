using Android.App;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// The user's chart templates in the order AppStorage keeps them, which is the order
    /// AppStorage.indexForChartTemplate counts in.
    /// </summary>
    class ChartTemplateAdapter : SimpleListAdapter
    {
        public ChartTemplateAdapter(Activity context) : base(context, AppStorage.UserTemplate)
        {
        }
    }
}
