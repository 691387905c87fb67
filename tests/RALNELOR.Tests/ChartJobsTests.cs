/*
 * Drives the chart pager through AppSession commands and checks the screen text the device
 * returns. Each test signs up a new user and reaches a chart from a list row, a search result or a
 * position. Pages are counted from zero, and the pager holds the rows of the list it was opened
 * from. Zoom, time frame and template chosen on one chart stay in force for later charts, even
 * after a restart.
 */
namespace RALNELOR.Tests
{
    /// <summary>The chart pager's jobs (issue 10), run on the stand-in device against the server stand-in.</summary>
    [Collection("Device")]
    public class ChartJobsTests
    {
        /// <summary>
        /// Drawer positions: 5 opens the symbol search and 3 the market index list, the same
        /// entries ListJobsTests reaches with those numbers.
        /// </summary>
        const string Search = "drawer 5", Indexes = "drawer 3";

        [Fact]
        public void A_list_row_search_and_a_position_open_the_chart_pager()
        {
            using var s = new AppSession();
            s.SignUp();
            // Row 1 of the five-row index list opens the pager at page 1 of 5, so the page number
            // equals the tapped row.
            var screen = s.Run(Indexes, "item wsList 1");
            Assert.Contains("picturechartviewpager ViewPager page 1 of 5", screen);
            Assert.Contains("subtitle: COMPQX", screen);

            // A search with a single match gives a pager of just that result, page 0 of 1.
            screen = s.Run(Search, "type SearchFragmentText MSFT", "item SearchList 0");
            Assert.Contains("title: Microsoft Corp", screen);
            Assert.Contains("picturechartviewpager ViewPager page 0 of 1", screen);

            screen = s.Run("drawer 1", "item mainList 1", "item PortfolioList 1");
            Assert.Contains("picturechartviewpager ViewPager page 1 of 2", screen);
            Assert.Contains("subtitle: KO", screen);
        }

        [Fact]
        public void A_page_shows_the_quote_and_the_chart_image_at_the_view_size_with_the_active_settings()
        {
            using var s = new AppSession();
            s.SignUp();
            var screen = s.Run(Search, "type SearchFragmentText MSFT", "item SearchList 0");
            Assert.Contains("chartprice TextView \"$415.20\"", screen);
            Assert.Contains("chartprice_net TextView \"+3.35\"", screen);
            Assert.Contains("chartprice_pct TextView \"+0.81%\"", screen);
            // Only the prefix is checked, since the time after it changes from run to run.
            Assert.Contains("chartImageUpdated TextView \"Delayed ", screen);
            // The bitmap is requested at the image view's size, with the starting settings of time
            // frame 15MIN, zoom 4 and template 1.
            Assert.Contains("chartImage ImageView bitmap 1080x1920 (MSFT tf=15MIN zoom=4 template=1)", screen);
        }

        [Fact]
        public void Paging_makes_the_symbol_active_and_the_ends_of_the_list_toast()
        {
            using var s = new AppSession();
            s.SignUp();
            // Paging back from page 0 toasts instead of moving.
            Assert.Contains("toast: Start of List", s.Run(Indexes, "item wsList 0", "page picturechartviewpager 0"));
            var screen = s.Run("page picturechartviewpager 2");
            Assert.Contains("subtitle: DJ-30", screen);
            Assert.Contains("chartprice TextView \"$43,870.35\"", screen);
            Assert.Contains("bitmap 1080x1920 (DJ-30 tf=15MIN", screen);
            // Page 4 is the last of five, so paging on to 5 toasts the end instead.
            Assert.Contains("toast: End Of List", s.Run("page picturechartviewpager 4", "page picturechartviewpager 5"));
        }

        [Fact]
        public void Zoom_time_frame_and_template_fetch_a_new_image_and_are_kept_for_the_next_chart()
        {
            using var s = new AppSession();
            s.SignUp();
            s.Run(Search, "type SearchFragmentText MSFT", "item SearchList 0");
            Assert.Contains("(MSFT tf=15MIN zoom=5 template=1)", s.Run("tap chartIn"));
            // Zooming in raises the zoom by one, from 4 to 5, and two zooms out take it down to 3.
            Assert.Contains("(MSFT tf=15MIN zoom=3 template=1)", s.Run("tap chartOut", "tap chartOut"));
            Assert.Contains("(MSFT tf=1DAY zoom=3 template=1)", s.Run("select tf 9"));
            // Template choice 2 gives template=3, while the starting choice 0 gives template 1, so
            // here the id is the choice plus one.
            Assert.Contains("(MSFT tf=1DAY zoom=3 template=3)", s.Run("select template 2"));

            // After a restart a different symbol is drawn with the last time frame, zoom and
            // template, and the spinners show those choices.
            var screen = s.Run("restart", Search, "type SearchFragmentText IBM", "item SearchList 0");
            Assert.Contains("(IBM tf=1DAY zoom=3 template=3)", screen);
            Assert.Contains("tf Spinner selected 9 \"Daily\"", screen);
            Assert.Contains("template Spinner selected 2 \"Momentum\"", screen);
        }

        [Fact]
        public void Add_to_Watchlist_adds_the_page_symbol_to_a_chosen_list()
        {
            using var s = new AppSession();
            s.SignUp();
            s.Run(Search, "type SearchFragmentText MSFT", "item SearchList 0");
            Assert.Contains("dialog: Add MSFT to\n  [0] My Watchlist", s.Run("menu Add to Watchlist"));
            Assert.Contains("toast: Added MSFT to My Watchlist", s.Run("dialog 0"));
        }
    }
}
