/*
 * Collects per-template match outcomes and folds them into one verdict: the set passes if any
 * template passed, and its score is the best single score. An implicit bool conversion lets a
 * caller test a result set directly in a condition.
 */
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Biometric
{
    public class BioMatchResults
    {
        /// <summary>
        /// Immutable record of one template comparison; the source template is stored but no
        /// property exposes it.
        /// </summary>
        public class TemplateMatchResult
        {
            private BioTemplate source;
            private bool passed;
            private double score;

            public TemplateMatchResult(BioTemplate source, bool passed, double score)
            {
                this.source = source;
                this.passed = passed;
                this.score = score;
            }

            public bool Passed
            {
                get { return passed; }
            }

            public double Score
            {
                get { return score; }
            }


        }

        List<TemplateMatchResult> results;
        public BioMatchResults()
        {
            results = new List<TemplateMatchResult>();
        }

        /// <summary>
        /// Chains to the parameterless constructor first so the list exists before AddRange copies
        /// the items in.
        /// </summary>
        public BioMatchResults(IEnumerable<TemplateMatchResult> res) : this()
        {
            results.AddRange(res);
        }

        public IEnumerable<TemplateMatchResult> Results
        {
            get { return results; }
        }

        public bool Passed
        {
            // False for an empty set, since Any over no items is false.
            get { return results.Any(x => x.Passed); }
        }

        public double Score
        {
            // Takes the highest score; on an empty set Enumerable.Max throws
            // InvalidOperationException.
            get { return results.Max(x => x.Score); }
        }

        public static implicit operator bool(BioMatchResults x)
        {
            return x.Passed;
        }
    }
}
