// Stands in for Android.App's fragments: FragmentManager transactions (replace, add, attach, detach),
// the back stack, and the fragment lifecycle that follows its host's state.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.OS;
using Android.Views;

namespace Android.App
{
    public enum PopBackStackFlags { None = 0, Inclusive = 1 }

    public enum FragmentTransit { None = 0, FragmentOpen = 4097 }

    public class Fragment : Java.Lang.Object, View.IOnCreateContextMenuListener
    {
        internal int state, containerId, backStackNesting;
        internal bool detached;
        internal ViewGroup container;
        internal string tag;
        internal FragmentManager childManager;
        internal Dictionary<int, object> savedViewState;

        public Activity Activity { get; internal set; }
        public Android.Content.Context Context => Activity;
        public View View { get; internal set; }
        public bool RetainInstance { get; set; }

        public FragmentManager ChildFragmentManager => childManager ??= new FragmentManager(null, this) { state = state };

        public virtual void OnAttach(Activity activity) { }
        public virtual void OnCreate(Bundle savedInstanceState) { }
        public virtual View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState) => null;
        public virtual void OnStart() { }
        public virtual void OnResume() { }
        public virtual void OnPause() { }
        public virtual void OnStop() { }
        public virtual void OnDestroyView() { }
        public virtual void OnDestroy() { }
        public virtual void OnDetach() { }
        public virtual void OnSaveInstanceState(Bundle outState) { }
        public virtual void OnCreateContextMenu(IContextMenu menu, View v, IContextMenuContextMenuInfo menuInfo) { }
        public virtual bool OnContextItemSelected(IMenuItem item) => false;

        public void RegisterForContextMenu(View view) => view.contextMenuListener = this;
    }

    public class FragmentManager : Java.Lang.Object
    {
        internal const int Created = 1, ViewCreated = 2, Started = 3, Resumed = 4;
        readonly Activity hostActivity;
        readonly Fragment parent;
        internal int state;
        readonly List<Fragment> active = new List<Fragment>(), added = new List<Fragment>();
        readonly List<FragmentTransaction> backStack = new List<FragmentTransaction>();
        readonly List<Action> pending = new List<Action>();
        bool scheduled;

        internal FragmentManager(Activity activity, Fragment parent)
        {
            hostActivity = activity;
            this.parent = parent;
        }

        Activity Host => parent != null ? parent.Activity : hostActivity;

        public int BackStackEntryCount => backStack.Count;

        public FragmentTransaction BeginTransaction() => new FragmentTransaction(this);

        public bool PopBackStackImmediate()
        {
            ExecPendingActions();
            return Pop(null, false);
        }

        public void PopBackStack(string name, PopBackStackFlags flags) => Enqueue(() => Pop(name, flags == PopBackStackFlags.Inclusive));

        internal Fragment FindFragmentByTag(string tag) => active.FirstOrDefault(f => f.tag == tag);

        internal void Enqueue(Action action)
        {
            lock (pending)
            {
                pending.Add(action);
                if (scheduled) return;
                scheduled = true;
            }
            ActivityThread.Post(ExecPendingActions);
        }

        internal void ExecPendingActions()
        {
            if (!ActivityThread.Looper.IsCurrentThread) throw new InvalidOperationException("Must be called from main thread of fragment host");
            while (true)
            {
                Action next;
                lock (pending)
                {
                    scheduled = false;
                    if (pending.Count == 0) return;
                    next = pending[0];
                    pending.RemoveAt(0);
                }
                if (Host?.destroyed != true) next();
            }
        }

        internal void Execute(FragmentTransaction t)
        {
            var ops = new List<FragmentTransaction.Op>();
            foreach (var op in t.ops)
            {
                if (op.cmd != FragmentTransaction.Cmd.Replace) { ops.Add(op); continue; }
                foreach (var old in added.Where(f => f.containerId == op.containerId && f != op.f).ToList())
                    ops.Add(new FragmentTransaction.Op { cmd = FragmentTransaction.Cmd.Remove, f = old });
                ops.Add(new FragmentTransaction.Op { cmd = FragmentTransaction.Cmd.Add, f = op.f, containerId = op.containerId });
            }
            t.executed = ops;
            if (t.addToBackStack)
            {
                backStack.Add(t);
                foreach (var op in ops) op.f.backStackNesting++;
            }
            foreach (var op in ops) Apply(op.cmd, op);
        }

        bool Pop(string name, bool inclusive)
        {
            int keep;
            if (name == null) keep = inclusive ? 0 : backStack.Count - 1;
            else
            {
                keep = backStack.FindLastIndex(t => t.name == name);
                if (keep < 0) return false;
                if (!inclusive) keep++;
            }
            if (keep < 0 || keep >= backStack.Count) return false;
            while (backStack.Count > keep)
            {
                var t = backStack[backStack.Count - 1];
                backStack.RemoveAt(backStack.Count - 1);
                foreach (var op in t.executed) op.f.backStackNesting--;
                for (var i = t.executed.Count - 1; i >= 0; i--)
                {
                    var op = t.executed[i];
                    Apply(op.cmd switch
                    {
                        FragmentTransaction.Cmd.Add => FragmentTransaction.Cmd.Remove,
                        FragmentTransaction.Cmd.Remove => FragmentTransaction.Cmd.Add,
                        FragmentTransaction.Cmd.Attach => FragmentTransaction.Cmd.Detach,
                        _ => FragmentTransaction.Cmd.Attach,
                    }, op);
                }
            }
            return true;
        }

        void Apply(FragmentTransaction.Cmd cmd, FragmentTransaction.Op op)
        {
            var f = op.f;
            switch (cmd)
            {
                case FragmentTransaction.Cmd.Add:
                    if (!active.Contains(f))
                    {
                        active.Add(f);
                        if (op.containerId != 0 || op.container != null)
                        {
                            f.containerId = op.containerId;
                            f.container = op.container;
                            f.tag = op.tag;
                        }
                    }
                    if (!added.Contains(f)) added.Add(f);
                    f.detached = false;
                    MoveToState(f, state);
                    break;
                case FragmentTransaction.Cmd.Remove:
                    added.Remove(f);
                    MoveToState(f, f.backStackNesting > 0 ? Math.Min(state, Created) : 0);
                    if (f.state == 0) active.Remove(f);
                    break;
                case FragmentTransaction.Cmd.Detach:
                    f.detached = true;
                    added.Remove(f);
                    MoveToState(f, Math.Min(state, Created));
                    break;
                case FragmentTransaction.Cmd.Attach:
                    f.detached = false;
                    if (!added.Contains(f)) added.Add(f);
                    MoveToState(f, state);
                    break;
            }
        }

        internal void DispatchState(int newState)
        {
            state = newState;
            foreach (var f in active.ToList())
                MoveToState(f, added.Contains(f) && !f.detached ? newState : Math.Min(newState, Created));
            if (newState == 0) { active.Clear(); added.Clear(); }
        }

        void MoveToState(Fragment f, int target)
        {
            var activity = Host;
            if (f.state < target)
            {
                if (f.state == 0)
                {
                    f.Activity = activity;
                    f.OnAttach(activity);
                    // OnCreate here always gets null, and so does OnCreateView below. Android
                    // passes null only on a first creation, and passes the saved Bundle when a
                    // fragment is recreated after its state was saved.
                    f.OnCreate(null);
                    f.state = Created;
                    f.childManager?.DispatchState(Created);
                }
                if (f.state == Created && target > Created)
                {
                    var container = Container(f);
                    var view = f.OnCreateView(activity.LayoutInflater, container, null);
                    f.View = view;
                    if (view != null && container != null) container.AddView(view);
                    RestoreViewState(f);
                    f.state = ViewCreated;
                    f.childManager?.DispatchState(ViewCreated);
                }
                if (f.state == ViewCreated && target > ViewCreated)
                {
                    f.OnStart();
                    f.state = Started;
                    f.childManager?.DispatchState(Started);
                }
                if (f.state == Started && target > Started)
                {
                    f.OnResume();
                    f.state = Resumed;
                    f.childManager?.DispatchState(Resumed);
                }
            }
            else if (f.state > target)
            {
                if (f.state == Resumed)
                {
                    f.childManager?.DispatchState(Started);
                    f.OnPause();
                    f.state = Started;
                }
                if (f.state == Started && target < Started)
                {
                    f.childManager?.DispatchState(ViewCreated);
                    f.OnStop();
                    f.state = ViewCreated;
                }
                if (f.state == ViewCreated && target < ViewCreated)
                {
                    f.childManager?.DispatchState(Created);
                    if (target == Created) SaveViewState(f);
                    f.OnDestroyView();
                    f.View?.Parent?.RemoveView(f.View);
                    f.View = null;
                    f.state = Created;
                }
                if (f.state == Created && target < Created)
                {
                    f.childManager?.DispatchState(0);
                    f.OnDestroy();
                    f.OnDetach();
                    f.Activity = null;
                    f.state = 0;
                }
            }
        }

        // The container by its id in the host's views (found again each time the view is made),
        // else the one the transaction was given.
        ViewGroup Container(Fragment f)
        {
            if (f.containerId > 0)
            {
                var root = parent != null ? parent.View : hostActivity.content;
                if (root?.FindViewTraversal(f.containerId) is ViewGroup group) return group;
                if (f.container == null) throw new ArgumentException("No view found for id " + ResourceTable.IdName(f.containerId) + " for fragment " + f.GetType().Name);
            }
            return f.container;
        }

        // As a phone keeps a fragment's views' state while it is on the back stack or detached:
        // the text of its edit fields and the check of its boxes, by id.
        static void SaveViewState(Fragment f)
        {
            if (f.View == null) return;
            f.savedViewState = new Dictionary<int, object>();
            void Save(View v)
            {
                // Only these two widget kinds are kept here. In Android, every view with an id
                // saves and restores its own state, whatever its kind.
                if (v.Id > 0 && v is Android.Widget.CheckBox box) f.savedViewState[v.Id] = box.Checked;
                else if (v.Id > 0 && v is Android.Widget.EditText edit) f.savedViewState[v.Id] = edit.Text;
                if (v is ViewGroup g) foreach (var c in g.children) Save(c);
            }
            Save(f.View);
        }

        static void RestoreViewState(Fragment f)
        {
            if (f.View == null || f.savedViewState == null) return;
            foreach (var p in f.savedViewState)
                switch (f.View.FindViewTraversal(p.Key))
                {
                    case Android.Widget.CheckBox box: box.Checked = (bool)p.Value; break;
                    case Android.Widget.EditText edit: edit.Text = (string)p.Value; break;
                }
            f.savedViewState = null;
        }

        internal void SaveState()
        {
            foreach (var f in active.ToList())
            {
                // The Bundle each fragment fills is dropped at once, so nothing saved here reaches
                // a later OnCreate. Android keeps it and hands it back when the fragment is
                // recreated.
                f.OnSaveInstanceState(new Bundle());
                f.childManager?.SaveState();
            }
        }

        internal bool DispatchContextItemSelected(IMenuItem item)
        {
            foreach (var f in added.ToList())
                if (!f.detached && (f.OnContextItemSelected(item) || f.childManager?.DispatchContextItemSelected(item) == true)) return true;
            return false;
        }
    }

    public class FragmentTransaction : Java.Lang.Object
    {
        internal enum Cmd { Add, Remove, Attach, Detach, Replace }

        internal sealed class Op
        {
            internal Cmd cmd;
            internal Fragment f;
            internal int containerId;
            internal ViewGroup container;
            internal string tag;
        }

        readonly FragmentManager manager;
        internal readonly List<Op> ops = new List<Op>();
        internal List<Op> executed;
        internal bool addToBackStack;
        internal string name;

        internal FragmentTransaction(FragmentManager manager) { this.manager = manager; }

        public FragmentTransaction Replace(int containerViewId, Fragment fragment)
        {
            ops.Add(new Op { cmd = Cmd.Replace, f = fragment, containerId = containerViewId });
            return this;
        }

        public FragmentTransaction AddToBackStack(string name)
        {
            addToBackStack = true;
            this.name = name;
            return this;
        }

        /// <summary>
        /// The transit is ignored and no animation runs. Android records it to pick the transition
        /// it plays when the transaction runs.
        /// </summary>
        public FragmentTransaction SetTransition(FragmentTransit transit) => this;

        public int Commit()
        {
            manager.Enqueue(() => manager.Execute(this));
            return addToBackStack ? manager.BackStackEntryCount : -1;
        }

        internal FragmentTransaction Add(ViewGroup container, Fragment fragment, string tag)
        {
            ops.Add(new Op { cmd = Cmd.Add, f = fragment, containerId = container.Id, container = container, tag = tag });
            return this;
        }

        internal FragmentTransaction Attach(Fragment fragment)
        {
            ops.Add(new Op { cmd = Cmd.Attach, f = fragment });
            return this;
        }

        internal FragmentTransaction Detach(Fragment fragment)
        {
            ops.Add(new Op { cmd = Cmd.Detach, f = fragment });
            return this;
        }

        internal void CommitNow() => manager.Execute(this);
    }
}
