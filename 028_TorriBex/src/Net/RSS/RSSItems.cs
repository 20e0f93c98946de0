using System;
using System.Collections;

namespace TorriBex.Net.RSS
{
    /// <summary>
    /// Represents a collection of RSSItem objects
    /// </summary>
    [Serializable()]
    public class RSSItems : CollectionBase
    {
		#region Properties

        /// <summary>
        /// Returns an RSS item in the current collection
        /// </summary>
        public RSSItem this[int item]
        {
            // An index outside 0..Count-1 throws ArgumentOutOfRangeException, unlike Remove, which
            // returns false.
            get{return Get(item);}
        }

		#endregion

		#region Methods

        /// <summary>
        /// Adds a new RSS item to the current collection
        /// </summary>
        /// <param name="rssItem"></param>
        public void Add(RSSItem rssItem)
        {
            // CollectionBase rejects a null item with ArgumentNullException.
            List.Add(rssItem);
        }

        /// <summary>
        /// Removes an RSS item at a specific location in the current collection
        /// </summary>
        public bool Remove(int index)
        {
            // Verify The Item Is Active
            if (index > (Count - 1) || index < 0) return false;
            else
            {
                // Remove The Current Item
                List.RemoveAt(index);
                return true;
            }
        }

        /// <summary>
        /// Returns an RSS item at a specific location in the current collection
        /// </summary>
        private RSSItem Get(int Index)
        {
            return (RSSItem)List[Index];
        }
		
		#endregion
    }
}
