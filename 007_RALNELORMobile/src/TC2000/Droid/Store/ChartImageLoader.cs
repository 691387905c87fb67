using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Android.Graphics;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.TC2000.Droid;
using Microsoft.AppCenter.Crashes;

namespace RALNELOR.Mobile.TC2000.Store
{
    /// <summary>
    /// Fetches one chart page's image in the background: each signal loads the chart for the
    /// page's symbol with the active chart settings at the page's size, and while the market is
    /// open the active page is also reloaded every REFRESH_MS.
    /// </summary>
    class ChartImageLoader
    {
        const int REFRESH_MS = 60000;
        static readonly HttpClient http = new HttpClient();

        readonly ImageChart chart;
        readonly AppState appState;
        readonly AsyncAutoResetEvent signal = new AsyncAutoResetEvent(false);
        CancellationTokenSource cancelSource;
        volatile bool dirty;
        volatile bool marketClosed;
        IManagedBitmap shown;

        public ChartImageLoader(ImageChart chart, AppState appState)
        {
            this.chart = chart;
            this.appState = appState;
        }

        public void setDirtyAndSignal()
        {
            dirty = true;
            signal.Set();
        }

        public void setMarketClosed()
        {
            marketClosed = true;
        }

        public void startBGTask()
        {
            cancelSource = new CancellationTokenSource();
            // The loop keeps its own token, so a later start does not revive a cancelled loop.
            var token = cancelSource.Token;
            Task.Run(async () =>
            {
                while (!token.IsCancellationRequested)
                {
                    bool signalled = await signal.WaitAsync(marketClosed ? Timeout.Infinite : REFRESH_MS);
                    if (token.IsCancellationRequested)
                        break;
                    // A signal loads a changed chart; a timeout refreshes the page on screen.
                    if (signalled ? dirty : chart.ActiveSymbol)
                        await load(token);
                }
            });
        }

        public void Cancel()
        {
            cancelSource?.Cancel();
            // Wakes the loop so it sees the cancellation.
            signal.Set();
        }

        /// <summary>
        /// Gives the shown bitmap back to BitmapCache for reuse by a later decode.
        /// </summary>
        public void RecycleBMP()
        {
            var old = Interlocked.Exchange(ref shown, null);
            if (old != null)
                BitmapCache.Current.Release(old);
        }

        async Task load(CancellationToken token)
        {
            var view = chart.View;
            var sym = chart.Symbol;
            // Not laid out yet: the page signals again once it has a size.
            if (view == null || sym == null || view.Width == 0 || view.Height == 0)
                return;
            dirty = false;

            var settings = AppStorage.ActiveChart;
            string url = appState.ImageURL + "mobservice.ashx?service=CHARTIMAGE"
                + "&sym=" + Uri.EscapeDataString(sym.Sym)
                + "&tf=" + Uri.EscapeDataString(settings.TF)
                + "&zoom=" + settings.Zoom
                + "&template=" + settings.TemplateID
                + "&w=" + view.Width
                + "&h=" + view.Height;
            try
            {
                byte[] png = await http.GetByteArrayAsync(url, token);
                var bmp = decode(png);
                chart.setImageBitmap(bmp.getBitmap());
                var old = Interlocked.Exchange(ref shown, bmp);
                if (old != null)
                    BitmapCache.Current.Release(old);
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception ex)
            {
                dirty = true;
                Crashes.TrackError(ex);
            }
        }

        /// <summary>
        /// Decodes into a pooled bitmap when one is large enough; pooled bitmaps too small for
        /// this image are recycled on the way.
        /// </summary>
        static IManagedBitmap decode(byte[] png)
        {
            var options = new BitmapFactory.Options { InJustDecodeBounds = true, InSampleSize = 1 };
            BitmapFactory.DecodeByteArray(png, 0, png.Length, options);

            var lease = BitmapCache.Current.Get(options);
            while (lease.hasBmp() && !BitmapCache.Current.canUseForInBitmap(lease.getBitmap(), options))
            {
                lease.Recycle();
                lease = BitmapCache.Current.Get(options);
            }

            options.InJustDecodeBounds = false;
            options.InMutable = true;
            if (lease.hasBmp())
            {
                options.InBitmap = lease.getBitmap();
                BitmapFactory.DecodeByteArray(png, 0, png.Length, options);
            }
            else
            {
                lease.SetBitmap(BitmapFactory.DecodeByteArray(png, 0, png.Length, options));
            }
            return lease;
        }
    }
}
