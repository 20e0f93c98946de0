using System;

namespace TorriBex.Data
{
    /// <summary>
    /// Local database Smart Card Split
    /// </summary>
    public class CardFileSplitLocal
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public CardFileSplitLocal()
        {
            // Guid.Empty marks identifiers that have not yet been assigned.
            FileCardLayoutId = Guid.Empty;
            SplitId = Guid.Empty;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cardLayoutId">unique identifier for the card layout this card split belongs to</param>
        /// <param name="splitStart">split start address</param>
        /// <param name="splitSize">split size</param>
        public CardFileSplitLocal(Guid cardLayoutId, int splitStart, int splitSize)
        {
            SplitId = Guid.Empty;
            FileCardLayoutId = cardLayoutId;
            // No range or overlap checks are made on the split bounds.
            SplitStart = splitStart;
            SplitSize = splitSize;
        }

        /// <summary>
        /// Unique identifier for the card layout this card split belongs to
        /// </summary>
        public Guid FileCardLayoutId { get; set; }

        /// <summary>
        /// Unique identifier for this card split
        /// </summary>
        public Guid SplitId { get; set; }

        /// <summary>
        /// Card split start address
        /// </summary>
        public int SplitStart { get; set; }

        /// <summary>
        /// Card split size
        /// </summary>
        public int SplitSize { get; set; }
    }
}
