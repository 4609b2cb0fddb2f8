/*
 * Keeps a set of items that may change while being enumerated: each item maps in a concurrent
 * dictionary to a wrapper holding a removed flag. An enumeration copies the current wrappers into
 * a queue and registers it in _activeIterators; Add pushes each new wrapper into every registered
 * queue and Remove flags the wrapper, so a running loop also yields items added mid-way and skips
 * items removed before it reaches them. Sync reconciles the contents with a new list and reports
 * each item as added, removed or unchanged.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Common.Helpers
{
    public class UpdatableCollection<T> : ICollection<T>
    {
        private readonly ConcurrentDictionary<T, Wrapper> _contents;
        private readonly SynchronizedCollection<ConcurrentQueue<Wrapper>> _activeIterators = new SynchronizedCollection<ConcurrentQueue<Wrapper>>();

        public UpdatableCollection()
        {
            _contents = new ConcurrentDictionary<T, Wrapper>();
        }

        public UpdatableCollection(IEnumerable<T> list)
        {
            _contents = new ConcurrentDictionary<T, Wrapper>(list.Select(x => new KeyValuePair<T, Wrapper>(x, new Wrapper(x))));
        }

        public void Add(T item)
        {
            // An item already present keeps its existing wrapper and only has the flag cleared, so
            // it is not queued a second time for a running enumeration.
            _contents.AddOrUpdate(
                item,
                newItem =>
                {
                    Wrapper newWrapper = new Wrapper(item);

                    // Holding the lock keeps the set of registered queues fixed while the new
                    // wrapper is pushed into each of them.
                    lock (_activeIterators.SyncRoot)
                    {
                        foreach (ConcurrentQueue<Wrapper> iterator in _activeIterators)
                        {
                            iterator.Enqueue(newWrapper);
                        }
                    }

                    return newWrapper;
                },
                (existingItem, existingWrapper) =>
                {
                    existingWrapper.Removed = false;
                    return existingWrapper;
                });
        }

        public bool Remove(T item)
        {
            if (item == null)
            {
                throw new ArgumentNullException(nameof(item));
            }

            Wrapper wrapper;

            if (_contents.TryRemove(item, out wrapper))
            {
                // Flagging the detached wrapper makes any enumeration that still holds it in its
                // queue skip it.
                wrapper.Removed = true;
                return true;
            }

            return false;
        }

        public void Sync(
            IEnumerable<T> items,
            IEqualityComparer<T> equalityComparer,
            Action<T> itemAdded = null,
            Action<T> itemRemoved = null,
            Action<T> itemUnchanged = null)
        {
            // Example: contents A and B with items B and C report B unchanged and C added, leaving
            // A in existingItems to be removed below. Matching uses equalityComparer, while Add
            // and Remove use the dictionary's own comparison.
            List<T> existingItems = _contents.Keys.ToList();
            foreach (T item in items)
            {
                List<T> existingItem = existingItems.Where(x => equalityComparer.Equals(x, item)).ToList();
                if (existingItem.Any())
                {
                    existingItems.Remove(existingItem.First());
                    itemUnchanged?.Invoke(item);
                }
                else
                {
                    Add(item);
                    itemAdded?.Invoke(item);
                }
            }

            foreach (var item in existingItems)
            {
                Remove(item);
                itemRemoved?.Invoke(item);
            }
        }

        public void Sync(
            IEnumerable<T> items,
            Action<T> itemAdded = null,
            Action<T> itemRemoved = null,
            Action<T> itemUnchanged = null)
        {
            Sync(items, EqualityComparer<T>.Default, itemAdded, itemRemoved, itemUnchanged);
        }

        [Obsolete("Not implemented")]
        void ICollection<T>.Clear()
        {
            throw new NotImplementedException();
        }

        public int Count => _contents.Count;

        public bool Contains(T item)
        {
            return _contents.ContainsKey(item);
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            _contents.Keys.CopyTo(array, arrayIndex);
        }

        public bool IsReadOnly => false;

        public IEnumerator<T> GetEnumerator()
        {
            // The body runs on the first MoveNext rather than on the GetEnumerator call, so the
            // snapshot reflects contents at that moment; the finally block unregisters the queue
            // once the loop ends or the enumerator is disposed.
            ConcurrentQueue<Wrapper> copy = new ConcurrentQueue<Wrapper>(_contents.Values);
            _activeIterators.Add(copy);

            try
            {
                while (copy.TryDequeue(out Wrapper wrapper))
                {
                    if (!wrapper.Removed)
                    {
                        yield return wrapper.Item;
                    }
                }
            }
            finally
            {
                _activeIterators.Remove(copy);
            }
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        protected class Wrapper
        {
            public T Item;
            public bool Removed;

            public Wrapper(T item)
            {
                Item = item;
            }
        }
    }
}
