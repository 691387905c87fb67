// Stands in for Android.OS (Bundle, Build, SystemClock, IBinder) and for the main looper: one UI
// thread that runs posted work in order, whose SynchronizationContext brings awaits back to it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.ExceptionServices;
using System.Threading;

namespace Android.OS
{
    public class Bundle : Java.Lang.Object
    {
        readonly Dictionary<string, object> map = new Dictionary<string, object>();
        public string GetString(string key) => map.TryGetValue(key, out var v) ? v as string : null;
        public void PutString(string key, string value) => map[key] = value;
        public bool GetBoolean(string key) => map.TryGetValue(key, out var v) && v is bool b && b;
        public void PutBoolean(string key, bool value) => map[key] = value;
        public int GetInt(string key) => map.TryGetValue(key, out var v) && v is int i ? i : 0;
        public void PutInt(string key, int value) => map[key] = value;
        public ICollection<string> KeySet() => map.Keys;
    }

    public enum BuildVersionCodes { P = 28 }

    public static class Build
    {
        public static string Model => "Stand-in device";

        public static class VERSION
        {
            public static BuildVersionCodes SdkInt => BuildVersionCodes.P;
            public static string Release => "9";
        }
    }

    public static class SystemClock
    {
        public static long ElapsedRealtime() => Environment.TickCount64;
    }

    public interface IBinder { }

    internal sealed class Binder : Java.Lang.Object, IBinder { }

    internal sealed class Looper : SynchronizationContext
    {
        readonly Queue<Action> queue = new Queue<Action>();
        readonly Thread thread;
        bool running = true, busy, dirty;
        int operations;
        long lastWork = Environment.TickCount64;
        internal Action Traversal;
        internal readonly List<string> Crashes = new List<string>();

        internal Looper()
        {
            thread = new Thread(Loop) { IsBackground = true, Name = "main" };
            thread.Start();
        }

        internal bool IsCurrentThread => Thread.CurrentThread == thread;

        internal void PostAction(Action action)
        {
            lock (queue)
            {
                if (!running) return;
                queue.Enqueue(action);
                lastWork = Environment.TickCount64;
                Monitor.PulseAll(queue);
            }
        }

        internal void Touch() => Interlocked.Exchange(ref lastWork, Environment.TickCount64);

        void Loop()
        {
            SetSynchronizationContext(this);
            while (true)
            {
                Action next;
                bool posted;
                lock (queue)
                {
                    while (running && queue.Count == 0 && !dirty) Monitor.Wait(queue);
                    if (!running) return;
                    posted = queue.Count > 0;
                    next = posted ? queue.Dequeue() : Traversal;
                    dirty = false;
                    busy = true;
                }
                Run(next);
                lock (queue)
                {
                    busy = false;
                    if (posted) dirty = true;
                    lastWork = Environment.TickCount64;
                    Monitor.PulseAll(queue);
                }
            }
        }

        void Run(Action action)
        {
            try { action?.Invoke(); }
            catch (Exception e) { Crash(e); }
        }

        internal void Crash(Exception e)
        {
            lock (Crashes) Crashes.Add(e.GetType().Name + ": " + e.Message);
            Android.App.ActivityThread.Log("E/AndroidRuntime: FATAL EXCEPTION: main " + e);
        }

        // Runs on the UI thread and waits for it; an exception comes back to the caller.
        internal T Invoke<T>(Func<T> func)
        {
            if (IsCurrentThread) return func();
            T result = default;
            ExceptionDispatchInfo error = null;
            using var done = new ManualResetEventSlim();
            lock (queue) if (!running) throw new InvalidOperationException("the device is off");
            PostAction(() =>
            {
                try { result = func(); }
                catch (Exception e) { error = ExceptionDispatchInfo.Capture(e); }
                finally { done.Set(); }
            });
            done.Wait();
            error?.Throw();
            return result;
        }

        // Returns once no UI work is queued or running, no HTTP call is out, no thread-pool work is
        // waiting for a thread (an HTTP reply's continuation may be), and the UI has been quiet a
        // short while (longer while an async void method is still awaiting).
        internal void Settle(int maxMs = 20000)
        {
            var start = Environment.TickCount64;
            lock (queue)
            {
                while (running && Environment.TickCount64 - start < maxMs)
                {
                    if (queue.Count == 0 && !busy && !dirty && HttpWatch.InFlight <= 0 && ThreadPool.PendingWorkItemCount == 0)
                    {
                        var quiet = Environment.TickCount64 - Interlocked.Read(ref lastWork);
                        if ((Volatile.Read(ref operations) == 0 && quiet >= 100) || quiet >= 600) return;
                    }
                    Monitor.Wait(queue, 20);
                }
            }
        }

        internal void Quit()
        {
            lock (queue) { running = false; queue.Clear(); Monitor.PulseAll(queue); }
        }

        public override void Post(SendOrPostCallback d, object state) => PostAction(() => d(state));
        public override void Send(SendOrPostCallback d, object state) => Invoke(() => { d(state); return 0; });
        public override void OperationStarted() => Interlocked.Increment(ref operations);
        public override void OperationCompleted() => Interlocked.Decrement(ref operations);
        public override SynchronizationContext CreateCopy() => this;
    }

    // Counts the HTTP requests in flight in this process, from HttpClient's diagnostic events.
    internal sealed class HttpWatch : IObserver<DiagnosticListener>, IObserver<KeyValuePair<string, object>>, IDisposable
    {
        internal static int InFlight;
        readonly Looper looper;
        readonly List<IDisposable> subscriptions = new List<IDisposable>();

        internal HttpWatch(Looper looper)
        {
            this.looper = looper;
            subscriptions.Add(DiagnosticListener.AllListeners.Subscribe(this));
        }

        public void OnNext(DiagnosticListener listener)
        {
            if (listener.Name == "HttpHandlerDiagnosticListener")
                lock (subscriptions) subscriptions.Add(listener.Subscribe(this, name => name == "System.Net.Http.Request" || name == "System.Net.Http.Response"));
        }

        public void OnNext(KeyValuePair<string, object> e)
        {
            if (e.Key == "System.Net.Http.Request") Interlocked.Increment(ref InFlight);
            else if (e.Key == "System.Net.Http.Response") Interlocked.Decrement(ref InFlight);
            looper.Touch();
        }

        public void OnCompleted() { }
        public void OnError(Exception error) { }

        public void Dispose()
        {
            lock (subscriptions) foreach (var s in subscriptions) s.Dispose();
        }
    }
}
