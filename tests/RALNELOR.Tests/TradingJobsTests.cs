/*
 * Exercises positions, the trade ticket and orders through AppSession, with each test signing up a
 * new user. Account and order data come over the socket on its own thread, which the device's
 * commands do not wait for. OpenTicket and Await therefore poll the screen until the expected text
 * shows. Line picks out one rendered line so that refresh times can be compared.
 */
using System.Linq;

namespace RALNELOR.Tests
{
    // Issue 11's jobs on the stand-in device: positions, the socket, the trade ticket and orders.
    [Collection("Device")]
    public class TradingJobsTests
    {
        /// <summary>
        /// The Account spinner line as it reads once both accounts have arrived; OpenTicket waits
        /// for it.
        /// </summary>
        const string Accounts = "Account Spinner selected 0 \"Simulated Trading\" of: Simulated Trading | Brokerage Account";

        // The socket's answers come on its own thread, which the device does not wait for: the ticket
        // is opened (from the drawer) until the accounts are there (on a busy machine the socket's sign-in
        // has taken over 20 s), about 40 s at most, and a screen is waited for until
        // it shows the text, 250 ms a time, about 20 s at most.
        static string OpenTicket(AppSession s)
        {
            // Each try opens the ticket from drawer entry 8; while the accounts are missing it
            // goes back and waits 250 ms, so 160 tries come to about 40 s.
            for (int i = 0; i < 160 && !s.Run("drawer 8").Contains(Accounts); i++)
                s.Run("back", "wait 250");
            // The screen from the last try, whether or not the accounts arrived.
            return s.Screen;
        }

        static string Await(AppSession s, string text)
        {
            // Up to 80 checks 250 ms apart, about 20 s; the screen is returned even if the text
            // never showed.
            for (int i = 0; i < 80 && !s.Screen.Contains(text); i++)
                s.Run("wait 250");
            return s.Screen;
        }

        /// <summary>
        /// Returns the first line whose trimmed text starts with the id and a space; First throws
        /// when there is none.
        /// </summary>
        static string Line(string screen, string id) => screen.Split('\n').First(l => l.TrimStart().StartsWith(id + " "));

        [Fact]
        public void My_positions_shows_an_accounts_positions_and_totals_sorts_refreshes_and_opens_the_chart()
        {
            using (var s = new AppSession())
            {
                s.SignUp();
                var screen = s.Run("drawer 1");
                // Drawer entry 1 lists the accounts, with Simulated Trading at row 3.
                Assert.Contains("[1] Brokerage Account", screen);
                Assert.Contains("[3] Simulated Trading", screen);

                screen = s.Run("item mainList 3");
                Assert.Contains("title: Simulated Trading", screen);
                Assert.Contains("[0] NVDA | 200 | 120.25 | 138.25 | 2.56% | 690 | 3,600 | 14.97%", screen);
                Assert.Contains("AccountValue TextView \"130,590\"", screen);

                // Sorting by price puts a different row first.
                screen = s.Run("tap priceCol");
                Assert.Contains("priceColHeader TextView \"Price\" icon arrowline5", screen);
                Assert.Contains("[0] MSFT", screen);

                var asOf = Line(screen, "RTDate");
                // The RTDate line changes within 6 s as the positions refresh.
                Assert.NotEqual(asOf, Line(s.Run("wait 6000"), "RTDate"));

                // After a pause alone (a dialog over the screen) the refresh goes on.
                asOf = Line(s.Run("pause", "wait 5500"), "RTDate");
                // A pause on its own does not stop the refresh: RTDate still changes afterwards.
                Assert.NotEqual(asOf, Line(s.Run("wait 6000"), "RTDate"));

                screen = s.Run("item PortfolioList 2");
                // The pager holds the three positions and opens at the tapped row 2.
                Assert.Contains("picturechartviewpager ViewPager page 2 of 3", screen);
                Assert.Contains("subtitle: NVDA", screen);
            }
        }

        [Fact]
        public void Once_signed_in_the_socket_brings_the_accounts_to_the_trade_ticket()
        {
            using (var s = new AppSession())
            {
                s.SignUp();
                Assert.Contains(Accounts, OpenTicket(s));
            }
        }

        [Fact]
        public void Trade_ticket_shows_the_refusal_then_places_a_limit_order_and_closes()
        {
            using (var s = new AppSession())
            {
                s.SignUp();
                OpenTicket(s);
                // With the fields left empty, the refusal comes at once.
                Assert.Contains("toast: Order Failed:The quantity and limit price must be numbers.", s.Run("tap SubmitOrder"));
                s.Run("wait 1000", "type Qty 0", "tap SubmitOrder");
                // The quantity check answers later, so the test waits for its toast.
                Assert.Contains("toast: Order Failed:The quantity must be positive.", Await(s, "toast: Order"));

                s.Run("wait 1000", "select Account 1", "select Side 1", "type Qty 10", "select OrderType 1",
                    "type LimitPrice 400.5", "select TimeInForce 3", "tap SubmitOrder");
                var screen = Await(s, "toast: Order");
                // A placed order closes the ticket and returns to the root screen.
                Assert.Contains("toast: Order Placed", screen);
                Assert.Contains("title: WatchLists", screen);
            }
        }

        [Fact]
        public void Orders_lists_the_chosen_accounts_orders_with_the_one_just_placed()
        {
            using (var s = new AppSession())
            {
                s.SignUp();
                OpenTicket(s);
                // A market order for 5 on account 1, leaving the order type at its default.
                s.Run("select Account 1", "type Qty 5", "tap SubmitOrder");
                Assert.Contains("toast: Order Placed", Await(s, "toast: Order"));

                s.Run("drawer 9", "select Account 1");
                // The orders screen, drawer entry 9, lists the new order once account 1 is chosen.
                Assert.Contains("[0] MSFT | Buy | 5 | Market | Submitted", Await(s, "[0] MSFT"));
            }
        }

        [Fact]
        public void EasyScans_from_the_drawer_stays_behind_its_permission()
        {
            using (var s = new AppSession())
            {
                s.SignUp();
                var screen = s.Run("drawer 10");
                // Drawer entry 10 is held behind a permission and shows that permission's dialog.
                Assert.Contains("dialog: Requires Gold Service", screen);
            }
        }
    }
}
