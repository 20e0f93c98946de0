/*
 * Keeps protocol servers in a private List behind ICollection and raises ItemAdded each time one
 * is added. Only Add raises the event. Clear and Remove change the list without notice.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Messaging
{
    public class ProtocolServerCollection : ICollection<IProtocolServer>
    {
        #region Event

        public event EventHandler<ItemAddedEventArgs> ItemAdded;
        #endregion

        #region Private Data

        private readonly List<IProtocolServer> internalList = new List<IProtocolServer>();

        #endregion

        #region ICollection<IProtocolServer> Members

        public int Count
        {
            get { return internalList.Count; }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public void Add(IProtocolServer item)
        {
            // The item is in the list before handlers run, so a handler that enumerates the
            // collection sees it. Handlers run synchronously on the caller's thread.
            internalList.Add(item);
            if (ItemAdded != null)
            {
                ItemAdded(this, new ItemAddedEventArgs(item));
            }
        }

        public void Clear()
        {
            internalList.Clear();
        }

        public bool Contains(IProtocolServer item)
        {
            return internalList.Contains(item);
        }

        public void CopyTo(IProtocolServer[] array, int arrayIndex)
        {
            internalList.CopyTo(array, arrayIndex);
        }

        public bool Remove(IProtocolServer item)
        {
            // Removes the first match only and raises no event.
            return internalList.Remove(item);
        }

        #endregion

        #region IEnumerable Members

        public IEnumerator<IProtocolServer> GetEnumerator()
        {
            return internalList.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return internalList.GetEnumerator();
        }

        #endregion
    }
}
