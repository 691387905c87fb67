/*
 * Holds one drawer entry as an icon id, a name and a DrawerType value, all set through the
 * constructor.
 */
namespace RALNELOR.Mobile.TC2000.Droid
{
    class DrawerItem
    {
				public int icon;
				public string name;
				public DrawerType type;
		public enum DrawerType
		{
			UserWL,
			Portfolio,
			MarketIndex,
			EasyScan,
			ComponentList,
			Forex,
			Search,
			Trade,
			Orders,
			SignOut,
			About,
			MarketMovers
		}

		public DrawerItem(int icon, string name, DrawerType type)
		{
			this.icon = icon;
			this.name = name;
			this.type = type;
		}
	}
}
