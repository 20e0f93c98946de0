/*
 * Inverts another comparer's ordering, Comparer<T>.Default if none is given, so sorting with it
 * gives descending order: comparing 1 and 2 yields a positive result, while equal items still give
 * 0.
 */
namespace TorriBex.Collections
{
    using System.Collections.Generic;

    public class ReverseComparer<T> : IComparer<T>
    {
        private IComparer<T> originalComparer;

        public ReverseComparer()
        {
            this.originalComparer = Comparer<T>.Default;
        }

        public ReverseComparer(IComparer<T> originalComparer)
        {
            this.originalComparer = originalComparer;
        }

        public int Compare(T x, T y)
        {
            int normalOrder = originalComparer.Compare(x, y);
            if (normalOrder == 0)
            {
                return 0;
            }
            else
            {
                return -normalOrder;
            }
        }
    }
}
