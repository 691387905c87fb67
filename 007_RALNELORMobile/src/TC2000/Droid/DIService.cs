/*
 * Provides one process-wide registry of singleton services keyed by type. The static constructor
 * creates current, whose private constructor registers the defaults, and hooks a handler that
 * prints unhandled exceptions to the console.
 */
using System;
using System.Collections.Generic;

using System.Diagnostics;

using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;

namespace RALNELOR.Mobile.TC2000.Droid
{
	class DIService
	{
		static public DIService current;
		static DIService ()
		{
			current = new DIService ();
            AppDomain.CurrentDomain.UnhandledException+=HandleUnhandledException;
		}
        protected static void HandleUnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            Exception e = (Exception)args.ExceptionObject;
            Console.WriteLine("========= MyHandler caught : " + e.Message + " " + e.StackTrace.ToString());
        }


		readonly Dictionary<Type, object> _RegisteredTypes = new Dictionary<Type, object> ();

		private DIService()
		{
			registerDefaults ();
		}

		/// <summary>
		/// ILog must be registered before ClientPacketHandler is created, because that line
		/// resolves it and Resolve throws for an unregistered type.
		/// </summary>
		private void registerDefaults()
		{
			// Register our singletons
            this.registerSingleton(new ListService());
            this.registerSingleton(new AppState());
            this.registerSingleton (new UserService ());
            this.registerSingleton<RALNELOR.Mobile.Massive.ILog>(new AppLog());
            ClientPacketHandler.Instance = new ClientPacketHandler(Resolve<RALNELOR.Mobile.Massive.ILog>());
        }

        /// <summary>
        /// Keys on the generic type argument, not the object's runtime type, so AppLog resolves
        /// only as ILog. A second registration for the same type is ignored and the first instance
        /// stays.
        /// </summary>
        public void registerSingleton<T>(T singleton)
		{
			var type = typeof(T);
			if (!this._RegisteredTypes.ContainsKey(type))
			{
				this._RegisteredTypes.Add(type, singleton);
			}
		}


		/// <summary>
		/// Exact-type lookup: an interface or base type resolves only if something was registered
		/// under that exact type.
		/// </summary>
		public T Resolve<T>()
		{
			var type = typeof(T);
			if (this._RegisteredTypes.ContainsKey(type))
			{
				return (T)this._RegisteredTypes[type];
			}

			throw new Exception("Unable to Resolve Type" + type.ToString());
		}
	}
}
