using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;

namespace RALNELOR.Mobile.TC2000.Droid
{
    /// <summary>
    /// The toolbar's right-hand buttons that the current screen asks for, by key. RootActivity
    /// puts them into the options menu on every prepare; a key added again replaces its button.
    /// </summary>
    class DynamicMenuItems
    {
        class Item
        {
            public int id;
            public string label;
            public Action clicked;
            public int icon;
            public bool visible;
        }

        readonly Dictionary<string, Item> items = new Dictionary<string, Item>();
        readonly HashSet<int> addedIds = new HashSet<int>();
        int nextId = 1;

        public void AddMenuItem(string key, Action clicked, string label, int icon)
        {
            Item item;
            if (!items.TryGetValue(key, out item))
            {
                item = new Item { id = nextId++ };
                items[key] = item;
            }
            item.clicked = clicked;
            item.label = label;
            item.icon = icon;
            item.visible = true;
        }

        /// <summary>
        /// Adds each registered button once, keeps its visibility up to date, and takes out the
        /// ones cleared since the last prepare.
        /// </summary>
        public void AddPendingItems(IMenu menu)
        {
            foreach (var id in addedIds.Where(id => !items.Values.Any(i => i.id == id)).ToList())
            {
                menu.RemoveItem(id);
                addedIds.Remove(id);
            }
            foreach (var item in items.Values)
            {
                var menuItem = menu.FindItem(item.id) ?? menu.Add(0, item.id, 0, item.label);
                menuItem.SetIcon(item.icon);
                menuItem.SetShowAsAction(ShowAsAction.Always);
                menuItem.SetVisible(item.visible);
                addedIds.Add(item.id);
            }
        }

        public bool OnSelected(IMenuItem menuItem)
        {
            var item = items.Values.FirstOrDefault(i => i.id == menuItem.ItemId);
            if (item == null)
            {
                return false;
            }
            item.clicked();
            return true;
        }

        /// <summary>
        /// Shows the buttons registered so far; one added later is shown anyway.
        /// </summary>
        public void Show()
        {
            foreach (var item in items.Values)
            {
                item.visible = true;
            }
        }

        /// <summary>
        /// Hides the buttons registered so far, such as those a previous screen left behind.
        /// </summary>
        public void Hide()
        {
            foreach (var item in items.Values)
            {
                item.visible = false;
            }
        }

        public void Clear()
        {
            items.Clear();
        }
    }
}
