/*
 * Pairs an item with its priority in a value type whose fields can be changed only inside it;
 * ToString renders the quoted item followed by the priority in brackets, such as "job"(3).
 */
namespace TorriBex.Collections
{
    public struct HeapNode<TItem, TPriority>
    {
        private TItem item;
        private TPriority priority;

        public HeapNode(TItem item, TPriority priority)
            : this()
        {
            this.item = item;
            this.priority = priority;
        }

        public TItem Item
        {
            get
            {
                return this.item;
            }
        }

        public TPriority Priority
        {
            get
            {
                return this.priority;
            }
        }

        /// <summary>
        /// Resets both fields to their type defaults; being internal, only code in this assembly
        /// can blank a node.
        /// </summary>
        internal void Clear()
        {
            this.item = default(TItem);
            this.priority = default(TPriority);
        }

        public override string ToString()
        {
            return "\"" + this.item.ToString() + "\"(" + this.priority.ToString() + ")";
        }
    }
}
