/*
 * Holds items in a list guarded by one private lock and hands them out highest priority first, so
 * producer and consumer threads can share it through the IProducerConsumerCollection contract.
 * Items are stored in arrival order. Priority is computed only when an item is taken, by running
 * the selector over every stored item, so each take sorts the whole list.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public class PrioritizedQueue<T> : IProducerConsumerCollection<T>
    {
        public PrioritizedQueue(Func<T, int> prioritySelector)
        {
            _prioritySelector = prioritySelector;
            lock (_lock)
            {
                _items = new List<T>();
            }
        }

        public object SyncRoot { get; } = new object();

        public bool TryAdd(T item)
        {
            lock (_lock)
            {
                _items.Add(item);
                return true;
            }
        }


        public bool TryTake(out T item)
        {
            lock (_lock)
            {
                if (_items.Count == 0)
                {
                    item = default(T);
                    return false;
                }

                // OrderByDescending is a stable sort, so among equal priorities the earliest added
                // item wins; with priorities 1, 5, 5 added in that order, the first item of
                // priority 5 is returned.
                item = _items.OrderByDescending(_prioritySelector).FirstOrDefault();
                _items.Remove(item);
                return true;
            }
        }


        public int Count
        {
            get
            {
                lock (_lock)
                {
                    return _items.Count;
                }
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            lock (_lock)
            {
                return _items.GetEnumerator();
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            lock (_lock)
            {
                return _items.GetEnumerator();
            }
        }

        public void CopyTo(Array array, int index)
        {
            lock (_lock)
            {
                // Only an array that is a T[] is accepted; any other Array raises
                // ArgumentOutOfRangeException and nothing is copied.
                if (!(array is T[]))
                {
                    throw new ArgumentOutOfRangeException(nameof(array));
                }

                _items.CopyTo((T[])array, index);
            }
        }

        public void CopyTo(T[] array, int index)
        {
            lock (_lock)
            {
                _items.CopyTo(array, index);
            }
        }

        public T[] ToArray()
        {
            lock (_lock)
            {
                return _items.ToArray();
            }
        }

        public bool IsSynchronized => true;

        private readonly object _lock = new object();
        private readonly List<T> _items;
        private readonly Func<T, int> _prioritySelector;
    }
}
