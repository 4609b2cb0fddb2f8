using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Common.Helpers
{
    /// <summary>
    /// Eventing helper class. Use as a global event aggregator/pubsub object.
    /// Example:
    /// Publisher:
    /// messageBus.Publish(new MenuHoverMessage { Sender = Actual, Origin = Actual, Name = Name,
    /// Processor = processorName, MouseOver = false });
    /// Two Subscribers:
    /// messageBus.Subscribe<NewsMessage>(async (e) => ...);
    /// messageBus.Subscribe<NewsMessage>((e) => ...);
    /// </summary>
    public class MessageBus
    {
        private class Subscription<T>: IDisposable
        {
            private Func<T, Task> AsyncAction { get; }

            private MessageBus Bus { get; }

            internal Subscription(Func<T, Task> asyncAction, MessageBus bus)
            {
                AsyncAction = asyncAction;
                Bus = bus;
            }

            public void Dispose()
            {
                Bus.Unsubscribe(AsyncAction);
            }
        }

        private ConcurrentDictionary<Type, List<object>> Subscribers { get; } = new ConcurrentDictionary<Type, List<object>>();

        // Publisher:
        // messageBus.Publish(new MenuHoverMessage { Sender = Actual, Origin = Actual, Name = Name, Processor =
        // processorName, MouseOver = false }); Two Subscribers: messageBus.Subscribe<NewsMessage>(async (e) =>
        // ...); messageBus.Subscribe<NewsMessage>((e) => ...);
        /// <summary>
        /// Subscribe to message. Returns an IDiposable - just call .Dispose() to unsubscribe
        /// </summary>
        /// <param name="action"></param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public virtual IDisposable Subscribe<T>(Action<T> action)
        {
            return Subscribe<T>(value => Task.Run(() => action(value)));
        }

        // Publisher:
        // messageBus.Publish(new MenuHoverMessage { Sender = Actual, Origin = Actual, Name = Name, Processor =
        // processorName, MouseOver = false }); Two Subscribers: messageBus.Subscribe<NewsMessage>(async (e) =>
        // ...); messageBus.Subscribe<NewsMessage>((e) => ...);
        /// <summary>
        /// Subscribe to message. Returns an IDiposable - just call .Dispose() to unsubscribe
        /// </summary>
        /// <param name="asyncAction"></param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public virtual IDisposable Subscribe<T>(Func<T, Task> asyncAction)
        {
            Subscribers.AddOrUpdate(typeof(T), _ => new List<object> { asyncAction }, (_, list) =>
            {
                list.Add(asyncAction);
                return list;
            });

            return new Subscription<T>(asyncAction, this);
        }

        // Publisher:
        // messageBus.Publish(new MenuHoverMessage { Sender = Actual, Origin = Actual, Name = Name, Processor =
        // processorName, MouseOver = false }); Two Subscribers: messageBus.Subscribe<NewsMessage>(async (e) =>
        // ...); messageBus.Subscribe<NewsMessage>((e) => ...);
        /// <summary>
        /// Subscribe once to message, and then unsubscribe after receiving a message. Returns an IDiposable - call
        /// Dispose if you want to unsubscribe manually after receiving one.
        /// </summary>
        /// <param name="action"></param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public virtual IDisposable SubscribeOnce<T>(Action<T> action)
        {
            return SubscribeOnce<T>(value => Task.Run(() => action(value)));
        }

        // Publisher:
        // messageBus.Publish(new MenuHoverMessage { Sender = Actual, Origin = Actual, Name = Name, Processor =
        // processorName, MouseOver = false }); Two Subscribers: messageBus.Subscribe<NewsMessage>(async (e) =>
        // ...); messageBus.Subscribe<NewsMessage>((e) => ...);
        /// <summary>
        /// Subscribe once to message, and then unsubscribe after receiving a message. Returns an IDiposable - call
        /// Dispose if you want to unsubscribe manually after receiving one.
        /// </summary>
        /// <param name="asyncAction"></param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public virtual IDisposable SubscribeOnce<T>(Func<T, Task> asyncAction)
        {
            IDisposable subscription = null;

            subscription = Subscribe<T>(args =>
            {
                subscription?.Dispose();
                subscription = null;
                
                return asyncAction(args);
            });

            return subscription;
        }

        /// <summary>
        /// Unsubscribe from events
        /// </summary>
        /// <param name="asyncAction"></param>
        private bool Unsubscribe<T>(Func<T, Task> asyncAction)
        {
            return Subscribers.TryGetValue(typeof(T), out var list) && list.Remove(asyncAction);
        }

        /// <summary>
        /// Publish a message to any listeners
        /// </summary>
        /// <param name="value"></param>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public virtual Task Publish<T>(T value)
        {
            if (!Subscribers.TryGetValue(typeof(T), out var list))
            {
                return Task.FromResult<object>(null);
            }

            return Task.WhenAll(list.Cast<Func<T, Task>>().ToList().Select(sub => sub(value) ?? Task.CompletedTask));
        }
    }
}
