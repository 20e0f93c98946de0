/*
 * Wraps a private List of message handlers behind IList, giving callers ordered, index-based
 * access. Every member forwards straight to that list. Order is insertion order, duplicates and
 * null entries are accepted, and bad indexes raise the list's ArgumentOutOfRangeException. No
 * locking is done, so concurrent changes need outside synchronization. The enumerators are the
 * list's own, so changing the collection while enumerating it throws InvalidOperationException.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Messaging
{
    public class MessageHandlerCollection : IList<IMessageHandler>
    {
        #region Private Data

        private readonly List<IMessageHandler> innerList = new List<IMessageHandler>();

        #endregion

        #region IList<MessageHandler> Members

        public int Count
        {
            get { return innerList.Count; }
        }

        public bool IsReadOnly
        {
            // The collection is always writable through every mutating member.
            get { return false; }
        }

        public IMessageHandler this[int index]
        {
            get
            {
                return innerList[index];
            }
            set
            {
                innerList[index] = value;
            }
        }

        /// <summary>
        /// Uses the handler type's default equality, so IndexOf, Contains and Remove match by
        /// reference unless the handler overrides Equals.
        /// </summary>
        public int IndexOf(IMessageHandler item)
        {
            return innerList.IndexOf(item);
        }

        public void Insert(int index, IMessageHandler item)
        {
            innerList.Insert(index, item);
        }

        public void RemoveAt(int index)
        {
            innerList.RemoveAt(index);
        }

        public void Add(IMessageHandler item)
        {
            innerList.Add(item);
        }

        public void Clear()
        {
            innerList.Clear();
        }

        public bool Contains(IMessageHandler item)
        {
            return innerList.Contains(item);
        }

        public void CopyTo(IMessageHandler[] array, int arrayIndex)
        {
            innerList.CopyTo(array, arrayIndex);
        }

        public bool Remove(IMessageHandler item)
        {
            // Removes only the first matching entry and returns false when none is found.
            return innerList.Remove(item);
        }

        public IEnumerator<IMessageHandler> GetEnumerator()
        {
            return innerList.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return innerList.GetEnumerator();
        }

        #endregion
    }
}
