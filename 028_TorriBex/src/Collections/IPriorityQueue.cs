namespace TorriBex.Collections
{
    /// <summary>
    /// Interface for priority queue.
    /// </summary>
    public interface IPriorityQueue<TItem, TPriority>
    {
        /// <summary>
        /// Gets the total capacity of the queue.
        /// </summary>
        int Capacity { get; }

        /// <summary>
        /// Reduce the total capacity to the number of items in the queue.
        /// </summary>
        void TrimCapacity();

        /// <summary>
        /// Gets the number of items in the queue.
        /// </summary>
        int Count { get; }

        /// <summary>
        /// Remove the first item from the queue.
        /// </summary>
        TItem Dequeue();

        /// <summary>
        /// Add an item to the queue.
        /// </summary>
        void Enqueue(TItem item, TPriority priority);

        /// <summary>
        /// Return the first item without removing it from the queue.
        /// </summary>
        TItem Peek();
    }
}
