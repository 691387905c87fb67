/*
 * Walks the list screens with AppSession: each test signs up a new user, opens lists from the
 * drawer by position and checks the rendered rows of symbol, price and change. A list opens on a
 * first page of 20 rows and one scroll takes it to 30. A chosen scan narrows the rows, and adding
 * or removing symbols updates the open list. The last test counts SYMBOLDATA requests with a
 * RequestCounter while the visible rows refresh on their 5-second loop.
 */
using System;
using System.Threading;

namespace RALNELOR.Tests
{
    // The jobs of the watchlists, system lists, market indexes, Forex, the list screen, adding and
    // removing symbols and the symbol search, run on the stand-in device against the server stand-in.
    [Collection("Device")]
    public class ListJobsTests
    {
        [Fact]
        public void My_watchlists_lists_the_users_watchlists_and_opens_one()
        {
            using var s = new AppSession();
            s.SignUp();
            // A new user has one watchlist, listed at position 0.
            Assert.Contains("[0] My Watchlist", s.Run("drawer 0"));
            var screen = s.Run("item mainList 0");
            Assert.Contains("title: My Watchlist", screen);
            Assert.Contains("\"Add to Watchlist\"", screen);
            // The new watchlist is empty, and its menu offers Add to Watchlist.
            Assert.Contains("wsList ListView 0 rows", screen);
        }

        [Fact]
        public void System_lists_lists_the_lists_under_2_and_opens_one()
        {
            using var s = new AppSession();
            s.SignUp();
            Assert.Contains("[2] Technology", s.Run("drawer 2"));
            var screen = s.Run("item mainList 0");
            Assert.Contains("title: Dow Jones Industrials", screen);
            // The first page of a system list holds 20 rows.
            Assert.Contains("wsList ListView 20 rows", screen);
            Assert.Contains("[0] NVDA | 138.25 | +2.56%", screen);
        }

        [Fact]
        public void Market_indexes_shows_the_indexes()
        {
            using var s = new AppSession();
            s.SignUp();
            var screen = s.Run("drawer 3");
            Assert.Contains("wsList ListView 5 rows", screen);
            Assert.Contains("[0] RUT | 2,406.70 | +0.60%", screen);
        }

        [Fact]
        public void Forex_shows_list_889()
        {
            using var s = new AppSession();
            s.SignUp();
            var screen = s.Run("drawer 4");
            Assert.Contains("title: Forex", screen);
            Assert.Contains("wsList ListView 6 rows", screen);
            Assert.Contains("[0] USDJPY | 154.32 | +0.34%", screen);
        }

        [Fact]
        public void List_screen_sorts_reverses_pages_filters_by_a_scan_and_opens_the_chart()
        {
            using var s = new AppSession();
            s.SignUp();
            var screen = s.Run("drawer 2", "item mainList 0");
            // Lists open sorted by change, descending; another tap on the same column flips the
            // order, and a tap on a different column sorts by that column.
            Assert.Contains("colChange TextView \"Change\" icon btn_list_column_arrow_sort_descend", screen);
            screen = s.Run("tap colChange");
            Assert.Contains("colChange TextView \"Change\" icon btn_list_column_arrow_sort_ascend", screen);
            // In ascending order, the row with the lowest change comes first.
            Assert.Contains("[0] BA | 172.45 | -1.63%", screen);
            Assert.Contains("[0] AAPL |", s.Run("tap colSymbol"));
            Assert.Contains("[0] WMT |", s.Run("tap colSymbol"));
            Assert.Contains("[0] VZ | 41.85", s.Run("tap colPrice"));
            // Scrolling loads the next page, taking the 20 rows to 30.
            Assert.Contains("wsList ListView 30 rows", s.Run("scroll wsList"));
            // With no scan chosen yet, the Scan menu opens the list of scan conditions.
            Assert.Contains("title: Select Condition to Scan", s.Run("menu Scan"));
            // Choosing a condition and refreshing filters the list to 12 rows and shows the scan's
            // name in filterSelect.
            screen = s.Run("item mainList 1", "tap refreshButton");
            Assert.Contains("filterSelect TextView \"Scan Down today", screen);
            Assert.Contains("wsList ListView 12 rows", screen);
            // Each further Scan menu tap switches the chosen scan off or on, moving between the 20
            // unfiltered rows and the 12 filtered ones.
            Assert.Contains("wsList ListView 20 rows", s.Run("menu Scan"));
            Assert.Contains("wsList ListView 12 rows", s.Run("menu Scan"));
            // Paged down, toggling the scan on and refreshing load from the first page again.
            Assert.Contains("wsList ListView 30 rows", s.Run("menu Scan", "scroll wsList"));
            Assert.Contains("wsList ListView 12 rows", s.Run("menu Scan"));
            // Refreshing after a scroll reloads only the first 20 rows.
            Assert.Contains("wsList ListView 20 rows", s.Run("tap filterSelect", "item mainList 3", "scroll wsList", "tap refreshButton"));
            screen = s.Run("tap filterSelect", "item mainList 0", "item wsList 2");
            // The pager holds the 18 rows on screen and opens at the tapped row 2.
            Assert.Contains("picturechartviewpager ViewPager page 2 of 18", screen);
        }

        [Fact]
        public void Symbols_are_added_through_search_and_the_dialog_and_removed_by_long_press()
        {
            using var s = new AppSession();
            s.SignUp();
            s.Run("drawer 0", "item mainList 0", "menu Add to Watchlist", "type SearchFragmentText MSFT");
            // Adding from the search returns to the list the search was started from, with the new
            // row shown.
            var screen = s.Run("item SearchList 0");
            Assert.Contains("toast: Added MSFT to My Watchlist", screen);
            Assert.Contains("[0] MSFT | 415.20 | +0.81%", screen);
            Assert.Contains("\"Add to Watchlist\"", screen);
            // The second symbol is added after the first, so row 0 is still the first symbol when
            // it is long-pressed.
            screen = s.Run("menu Add to Watchlist", "type SearchFragmentText AAPL", "item SearchList 0", "long wsList 0");
            Assert.Contains("removefromlist \"Remove from list\"", screen);
            screen = s.Run("menu removefromlist");
            Assert.Contains("toast: Symbol MSFT removed", screen);
            // One row is left: the symbol added second.
            Assert.Contains("wsList ListView 1 rows", screen);
            Assert.Contains("dialog: Add AAPL to", s.Run("long wsList 0", "menu addtolist"));
            Assert.Contains("toast: Added AAPL to My Watchlist", s.Run("dialog 0"));
            screen = s.Run("drawer 0", "item mainList 0");
            // Adding a symbol the list already holds leaves a single row for it.
            Assert.Contains("wsList ListView 1 rows", screen);
            Assert.Contains("[0] AAPL |", screen);
        }

        [Fact]
        public void Search_lists_matches_opens_the_chart_and_adds_to_a_list()
        {
            using var s = new AppSession();
            s.SignUp();
            var screen = s.Run("drawer 5", "type SearchFragmentText micro");
            // A partial name matches; result 1 is the row used below.
            Assert.Contains("[1] Microsoft Corp | MSFT", screen);
            Assert.Contains("dialog: Add MSFT to", s.Run("long SearchList 1", "menu addtolist"));
            Assert.Contains("toast: Added MSFT to My Watchlist", s.Run("dialog 0"));
            screen = s.Run("item SearchList 1");
            Assert.Contains("subtitle: MSFT", screen);
            Assert.Contains("chartprice TextView \"$415.20\"", screen);
        }

        [Fact]
        public void Visible_rows_refresh_every_5_s_by_one_loop_after_a_pause_and_resume()
        {
            using var s = new AppSession();
            // Counts only requests whose text contains service=SYMBOLDATA, from here until it is
            // disposed.
            using var requests = new RequestCounter("service=SYMBOLDATA");
            s.SignUp();
            // The rtDate text is kept from before counting starts, to compare with the screen at
            // the end.
            var before = s.Run("drawer 2", "item mainList 0", "item wsList 0", "back", "pause", "wait 7500");
            // Read midway between the restarted loop's refreshes (5 and 10 s after the pause), then counted from just after a
            // refresh, for 8 s on this clock (the device may settle for longer after a wait): one loop refreshes once more, a
            // second loop adds its own. A busy machine can delay a refresh into the next window, so a window is counted again,
            // up to three times: no loop, or a second one, shows in every window.
            int counted = 0;
            // The first window is always counted; a further one is counted only when the last
            // count was not 1, with at most three in all.
            for (int tries = 0; tries < 3 && (tries == 0 || counted != 1); tries++)
            {
                var seen = Volatile.Read(ref requests.Count);
                // Waits up to 600 × 10 ms = 6 s for one more request, so the window starts just
                // after a refresh.
                for (int i = 0; i < 600 && Volatile.Read(ref requests.Count) == seen; i++) Thread.Sleep(10);
                // Zeroed atomically, since the refresh thread may be adding to the count at the
                // same moment.
                Interlocked.Exchange(ref requests.Count, 0);
                // With refreshes 5 s apart, an 8 s window holds exactly one refresh of a single
                // loop, at 5 s; a second loop would add at least one more.
                Thread.Sleep(8000);
                counted = Volatile.Read(ref requests.Count);
            }
            var after = s.Run("wait 0");
            Assert.Equal(1, counted);
            // The text after the first rtDate label must differ between the two screens, showing
            // that the rows were refreshed.
            Assert.NotEqual(before.Split("rtDate")[1], after.Split("rtDate")[1]);
        }
    }
}
