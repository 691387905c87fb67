/*
 * Plain message objects that screens pass to one another. Each derives from the empty BaseCommand
 * and carries only the data its receiver needs: a list to open with its title and mode, a symbol
 * and its ID, a selected list row, or a symbol's data. SeparatedListFragment builds a
 * ShowWatchList and publishes one whenever a row is tapped.
 */
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Massive.ViewModel;


namespace RALNELOR.Mobile.TC2000.Droid.Commands
{
    /// <summary>
    /// Abstract and empty; it only gives every command one common base type.
    /// </summary>
    abstract class BaseCommand
    {
        protected BaseCommand()
        {
        }
    }

    class ShowPortfolio : BaseCommand
    {
        public ShowPortfolio(string listID, string Title) : base()
        {
            this.listID = listID;
            this.Title = Title;
            // Mode is fixed to Brokerage here, and as a getter-only property it cannot change
            // after construction.
            this.Mode = WatchListViewState.ListModeEnum.Brokerage;
        }
        public string listID { get; set; }
        public string Title { get; set; }
        public WatchListViewState.ListModeEnum Mode { get; }

    }

    /// <summary>
    /// Asks the root screen to open a list; AppStorage keeps the last one as JSON, which the
    /// constructor's parameter names let JsonConvert read back.
    /// </summary>
    class ShowWatchList : BaseCommand
    {
        public ShowWatchList(string listID, string Title, WatchListViewState.ListModeEnum Mode) : base()
        {
            this.listID = listID;
            this.Title = Title;
            this.Mode = Mode;
        }
        public string listID { get; set; }
        public string Title { get; set; }
        public WatchListViewState.ListModeEnum Mode { get; set; }

        public bool Empty()
        {
            // True when listID is null or "", meaning no list has been chosen; Title and Mode are
            // not checked.
            return string.IsNullOrEmpty(listID);
        }
    }


    class ActiveSymbol : BaseCommand
    {
        public ActiveSymbol(int id, string sym) : base()
        {
            this.Sym = sym;
            this.id = id;
        }
        public string Sym { get; set; }
        public int id { get; set; }

    }

    class SelectListItem : BaseCommand
    {
        /// <summary>
        /// The constructor leaves index unset, so it stays 0 until a caller assigns it.
        /// </summary>
        public int index;
        public ListData ActiveList;
        public SelectListItem(ListData ld) : base()
        {
            this.ActiveList = ld;
        }
    }

    class ShowSymbol : BaseCommand
    {
        public SymbolDataJsonReturn Sym;
        public ShowSymbol(SymbolDataJsonReturn sym) : base()
        {
            this.Sym = sym;
        }
    }
}
