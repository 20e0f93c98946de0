using System;
using System.Collections.Generic;
using TorriBex.Data.LocalCard;

namespace TorriBex.Data
{
    /// <summary>
    /// Local database Smart Card Layout
    /// </summary>
    public class CardLayoutLocal
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public CardLayoutLocal()
        {
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
            FileCardLayoutId = Guid.Empty;
            CardTypeId = Guid.Empty;
            // Both lists start empty, so callers can add to them at once.
            CardFiles = new List<CardFileLocal>();
            CardFileSplits = new List<CardFileSplitLocal>();
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name">card layout name</param>
        /// <param name="cardSize">card size</param>
        /// <param name="cardType">unique id for the card type</param>
        public CardLayoutLocal(string name, int cardSize, Guid cardType)
        {
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
            FileCardLayoutId = Guid.Empty;
            CardLayoutName = name;
            CardSize = cardSize;
            CardTypeId = cardType;
            CardFileSplits = new List<CardFileSplitLocal>();
            CardFiles = new List<CardFileLocal>();
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="name">card layout name</param>
        /// <param name="cardSize">card size</param>
        /// <param name="cardType">unique id for the card type</param>
        /// <param name="splits">card file splits. There can be between 0 and 4 card splits</param>
        /// <param name="files">card files. There can be between 0 and 32 card files.</param>
        public CardLayoutLocal(string name, int cardSize, Guid cardType, List<CardFileSplitLocal> splits, List<CardFileLocal> files)
        {
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
            FileCardLayoutId = Guid.Empty;
            CardLayoutName = name;
            CardSize = cardSize;
            CardTypeId = cardType;
            // The lists are stored as passed, with no copy and no null check; the 0 to 4 and 0 to
            // 32 limits are not enforced here.
            CardFileSplits = splits;
            CardFiles = files;
        }

        /// <summary>
        /// Unique identifier for this card layout
        /// </summary>
        public Guid FileCardLayoutId { get; set; }

        /// <summary>
        /// Card size
        /// </summary>
        public int CardSize { get; set; }

        /// <summary>
        /// Unique id for the card type associated with this card layout
        /// </summary>
        public Guid CardTypeId { get; set; }

        /// <summary>
        /// Card layout name
        /// </summary>
        public string CardLayoutName { get; set; }

        /// <summary>
        /// Date and Time card layout was created in UTC time
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Date and Time card layout was modified in UTC time
        /// </summary>
        public DateTime ModifiedOn { get; set; }

        /// <summary>
        /// List of card files
        /// </summary>
        public List<CardFileLocal> CardFiles { get; set; }

        /// <summary>
        /// Whether card layout was deleted
        /// </summary>
        public bool IsDeleted { get; set; }

        /// <summary>
        /// List of card file splits
        /// </summary>
        public List<CardFileSplitLocal> CardFileSplits { get; set; }
    }
}
