/*
 * Adds two sequence helpers: Group splits a sequence into consecutive chunks of at most maxSize
 * items, and QuickSort sorts an IList in place with a comparer. Every group from one Group call
 * pulls from the same shared enumerator, so groups must be read fully and in order; reading a
 * group a second time continues from where the source stands rather than restarting.
 */
namespace TorriBex.Collections
{
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// A group sets FoundSourceEnd itself once MoveNext fails, and Group reads it to decide whether
    /// to produce another group.
    /// </summary>
    internal class EnumerableGroup<T> : IEnumerable<T>
    {
        private readonly int maxSize;

        private readonly IEnumerator<T> source;

        public EnumerableGroup(IEnumerator<T> source, int maxSize)
        {
            this.maxSize = maxSize;
            this.source = source;
        }

        public int MaxSize
        {
            get
            {
                return maxSize;
            }
        }

        public IEnumerator<T> Source
        {
            get
            {
                return this.source;
            }
        }

        internal bool FoundSourceEnd
        { get; set; }

        public IEnumerator<T> GetEnumerator()
        {
            for (int i = 0; (!this.FoundSourceEnd) && (i < this.MaxSize); i++)
            {
                this.FoundSourceEnd = !this.Source.MoveNext();
                if (!this.FoundSourceEnd)
                {
                    yield return this.Source.Current;
                }
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }

    public static class SortExtentions
    {
        public static IEnumerable<IEnumerable<T>> Group<T>(this IEnumerable<T> source, int maxSize)
        {
            IEnumerator<T> current = source.GetEnumerator();

            EnumerableGroup<T> last;
            // The end check runs only after the caller moves past the yielded group, so a group
            // must be consumed before the next is requested; with 4 items and maxSize 2 a third,
            // empty group appears, because the end is found only by the MoveNext after the fourth
            // item.
            do
            {
                last = new EnumerableGroup<T>(current, maxSize);
                yield return last;
            }
            while (!last.FoundSourceEnd);
        }


        public static void QuickSort<T>(this IList<T> list, IComparer<T> comparer)
        {
            list.QuickSort(0, list.Count - 1, comparer);
        }

        public static void QuickSort<T>(this IList<T> list)
        {
            list.QuickSort(0, list.Count - 1, Comparer<T>.Default);
        }

        /// <summary>
        /// The count parameter is used as the inclusive last index, not a length, which is why the
        /// overloads pass list.Count - 1; an empty or one-item range returns at once.
        /// </summary>
        public static void QuickSort<T>(this IList<T> list, int index, int count, IComparer<T> comparer)
        {
            if (count <= index)
            {
                return;
            }

            int pivot = GetPivotPoint(list, index, count, comparer);

            if (pivot > index)
            {
                list.QuickSort(index, pivot - 1, comparer);
            }

            if (pivot < count)
            {
                list.QuickSort(pivot + 1, count, comparer);
            }
        }

        /// <summary>
        /// Partitions the range around its first element: m scans right past items not greater than
        /// the pivot, n scans left past items not less, out-of-place pairs are swapped, and finally
        /// the pivot is swapped to n, which is returned. For [3, 1, 4, 2] this swaps 4 with 2, then
        /// 2 with 3, giving [2, 1, 3, 4] and returning 2.
        /// </summary>
        private static int GetPivotPoint<T>(IList<T> input, int begPoint, int endPoint, IComparer<T> comparer)
        {
            int pivot = begPoint;
            int m = begPoint + 1;
            int n = endPoint;

            while ((m < endPoint) && (comparer.Compare(input.ElementAt(pivot), input.ElementAt(m)) >= 0))
            {
                m++;
            }

            while ((n > begPoint) && (comparer.Compare(input[pivot], input[n]) <= 0))
            {
                n--;
            }

            while (m < n)
            {
                T temp = input[m];
                input[m] = input[n];
                input[n] = temp;

                while ((m < endPoint) && (comparer.Compare(input[pivot], input[m]) >= 0))
                {
                    m++;
                }

                while ((n > begPoint) && (comparer.Compare(input[pivot], input[n]) <= 0))
                {
                    n--;
                }
            }

            if (pivot != n)
            {
                T temp = input[n];
                input[n] = input[pivot];
                input[pivot] = temp;
            }

            return n;
        }
    }
}
