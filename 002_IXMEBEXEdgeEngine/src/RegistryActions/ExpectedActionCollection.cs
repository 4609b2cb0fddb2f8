/*
 * Tracks expected actions by integer ID in a concurrent dictionary and signals an async auto-reset
 * event after each add, modify or remove attempt, so a caller waiting in WaitAsync wakes up and
 * can re-read the state. The listing methods return keys or display strings ordered by each
 * action's Queued value. Once every stored action is RestartPending, ReadyToRestart becomes true
 * and TryAdd refuses new items.
 */
using IXMEBEX.Edge.Engine.Helpers;
using Nito.AsyncEx;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine.RegistryActions
{
    public class ExpectedActionCollection : IEnumerable<ExpectedAction>
    {
        /// <summary>
        /// Set wakes one waiter, or stays set until the next wait if nobody is waiting.
        /// </summary>
        readonly AsyncAutoResetEvent AsyncModifiedEvent = new AsyncAutoResetEvent();

        protected ConcurrentDictionary<int, ExpectedAction> Items { get; } = new ConcurrentDictionary<int, ExpectedAction>();

        public IEnumerator<ExpectedAction> GetEnumerator() =>
            Items.Values.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() =>
            GetEnumerator();

        public bool ReadyToRestart
        {
            get
            {
                // An empty collection is never ready, because All alone would be true when there
                // are no items.
                return Items.Any() && Items.All(x => x.Value.Status == ExpectedActionStatus.RestartPending);
            }
        }

        public async Task<object> WaitAsync(CancellationToken cancellationToken) =>
            await cancellationToken.Or(AsyncModifiedEvent).WaitAsync().ConfigureAwait(false);

        /// <summary>
        /// The items are sorted again on every call, since the dictionary itself keeps no order.
        /// </summary>
        IOrderedEnumerable<KeyValuePair<int, ExpectedAction>> OrderedItems =>
            Items.OrderBy(x => x.Value.Queued);

        public IEnumerable<int> GetAllKeys() => OrderedItems.Select(x => x.Key);

        public IEnumerable<string> GetDelimitedDisplayList(params int[] actionIds) =>
           OrderedItems.Where(x => actionIds.Contains(x.Key)).Select(x => x.Value.ToString());

        public IEnumerable<int> GetKeysByStatus(params ExpectedActionStatus[] actionStatuses) =>
            OrderedItems.Where(x => actionStatuses.Contains(x.Value.Status)).Select(x => x.Key);

        public bool TryAdd(ExpectedAction pendingItem)
        {
            if (ReadyToRestart) return false;

            // The event is still set when the ID already exists and the add returns false.
            var result = Items.TryAdd(pendingItem.ID, pendingItem);
            AsyncModifiedEvent.Set();
            return result;
        }

        public bool TryGet(int key, out ExpectedAction expectedAction) => Items.TryGetValue(key, out expectedAction);

        /// <summary>
        /// remove entry if exist.
        /// </summary>
        /// <param name="key"></param>
        /// <returns>true if entry is entirely absent</returns>
        public bool TryRemove(int key)
        {
            // wake up anyone waiting regardless
            AsyncModifiedEvent.Set();

            // if entry is absent by end of this method, return true
            if (!Items.TryGetValue(key, out var existing))
                return true;

            return Items.TryRemove(key, out existing);
        }

        public bool TryModify(int key, Action<ExpectedAction> modify)
        {
            // try to find existing entry
            if (!Items.TryGetValue(key, out var existing))
                return false;

            // modify
            modify(existing);
            // The delegate changes the stored object in place, so nothing is re-inserted; waiters
            // are then woken to see the change.
            AsyncModifiedEvent.Set();
            return true;
        }
    }
}
