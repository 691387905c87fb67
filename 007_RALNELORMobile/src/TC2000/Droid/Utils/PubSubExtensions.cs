using System;
using System.Collections.Generic;
using System.Linq;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    /// <summary>
    /// In-process messages between screens: a subscriber registers a handler per message type and
    /// every Publish of that type calls the handlers at once, on the publishing thread.
    /// </summary>
    public static class PubSubExtensions
    {
        class Subscription
        {
            public object Subscriber;
            public Type MessageType;
            public Delegate Handler;
        }

        static readonly List<Subscription> subscriptions = new List<Subscription>();

        public static void Subscribe<T>(this object subscriber, Action<T> handler)
        {
            lock (subscriptions)
            {
                subscriptions.Add(new Subscription { Subscriber = subscriber, MessageType = typeof(T), Handler = handler });
            }
        }

        public static void Unsubscribe(this object subscriber)
        {
            lock (subscriptions)
            {
                subscriptions.RemoveAll(s => ReferenceEquals(s.Subscriber, subscriber));
            }
        }

        public static void Unsubscribe<T>(this object subscriber)
        {
            lock (subscriptions)
            {
                subscriptions.RemoveAll(s => ReferenceEquals(s.Subscriber, subscriber) && s.MessageType == typeof(T));
            }
        }

        public static void Publish<T>(this object publisher, T message)
        {
            Publish(message);
        }

        /// <summary>
        /// Handlers run over a copy, so a handler may subscribe or unsubscribe while it runs.
        /// </summary>
        public static void Publish<T>(T message)
        {
            List<Subscription> targets;
            lock (subscriptions)
            {
                targets = subscriptions.Where(s => s.MessageType == typeof(T)).ToList();
            }
            foreach (var s in targets)
            {
                ((Action<T>)s.Handler)(message);
            }
        }
    }
}
