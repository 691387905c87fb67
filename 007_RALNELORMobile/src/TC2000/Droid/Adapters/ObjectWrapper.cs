namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Carries a .NET item through an adapter's GetItem; ObjectTypeHelper.Cast reads Instance back.
    /// </summary>
    class ObjectWrapper<T> : Java.Lang.Object
    {
        public ObjectWrapper(T instance)
        {
            Instance = instance;
        }

        public T Instance { get; }
    }
}
