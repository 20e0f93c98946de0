/*
 * Computes an edit script between two sequences from a longest-common-subsequence table, with the
 * caller's match function deciding which source and destination items correspond. The constructor
 * copies both inputs into lists, fills the table, then GetDiff walks it back from the far corner
 * and records Update, Add and Remove actions in forward order. ContainsOnlyUpdates stays true only
 * when no Add or Remove is recorded.
 */
namespace TorriBex.Collections
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class ListDiff<S, D>
    {
        public List<ListDiffAction<S, D>> Actions { get; private set; }

        public bool ContainsOnlyUpdates { get; private set; }

        public ListDiff(IEnumerable<S> sources, IEnumerable<D> destinations, Func<S, D, bool> match)
        {
            if (sources == null)
            {
                throw new ArgumentNullException("sources");
            }

            if (destinations == null)
            {
                throw new ArgumentNullException("destinations");
            }

            if (match == null)
            {
                throw new ArgumentNullException("match");
            }

            List<S> s = new List<S>(sources);
            List<D> d = new List<D>(destinations);

            Actions = new List<ListDiffAction<S, D>>();

            int sourceCount = s.Count;
            int destCount = d.Count;

            // LCSs[i, j] holds the most matches possible between the first i sources and first j
            // destinations; row and column 0 stay 0 as the empty-prefix base case.
            int[,] LCSs = new int[sourceCount + 1, destCount + 1];

            for (int itSource = 1; itSource <= sourceCount; itSource++)
            {
                for (int itDest = 1; itDest <= destCount; itDest++)
                {
                    if (match(s[itSource - 1], d[itDest - 1]))
                    {
                        LCSs[itSource, itDest] = LCSs[itSource - 1, itDest - 1] + 1;
                    }
                    else
                    {
                        LCSs[itSource, itDest] = Math.Max(LCSs[itSource, itDest - 1], LCSs[itSource - 1, itDest]);
                    }
                }
            }

            ContainsOnlyUpdates = true;
            GetDiff(LCSs, s, d, sourceCount, destCount, match);
        }

        /// <summary>
        /// Recursing before adding means the earliest actions are appended first, and recursion
        /// depth reaches at most the sum of both lengths. For sources [a, b] and destinations [b,
        /// c] under equality this yields Remove a, Update b to b, Add c.
        /// </summary>
        private void GetDiff(int[,] c, List<S> x, List<D> y, int i, int j, Func<S, D, bool> match)
        {
            // check for a match - if match then the item remains the same
            if (i > 0 && j > 0 && match(x[i - 1], y[j - 1]))
            {
                GetDiff(c, x, y, i - 1, j - 1, match);
                
                this.Actions.Add(new ListDiffAction<S,D>(ListDiffActionType.Update, x[i - 1], y[j - 1]));
                return;
            }
            else
            {
                // check for appends - at this point the previous items are the same
                if (j > 0 && (i == 0 || c[i, j - 1] >= c[i - 1, j]))
                {
                    GetDiff(c, x, y, i, j - 1, match);
                    ContainsOnlyUpdates = false;
                    this.Actions.Add(new ListDiffAction<S, D>(ListDiffActionType.Add, default(S), y[j - 1]));
                    return;
                }
                else
                {
                    // check for removes
                    if (i > 0 && (j == 0 || c[i, j - 1] < c[i - 1, j]))
                    {
                        GetDiff(c, x, y, i - 1, j, match);
                        ContainsOnlyUpdates = false;
                        this.Actions.Add(new ListDiffAction<S,D>(ListDiffActionType.Remove, x[i - 1], default(D)));
                        return;
                    }
                }
            }
        }
    }
}
