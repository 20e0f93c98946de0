using System;
using System.Collections.Generic;

namespace TorriBex.Data
{
    /// <summary>
    /// Local database Smart Card File
    /// </summary>
    public class CardFileLocal
    {
        /// <summary>
        /// Enumeration representing card file type
        /// </summary>
        public enum CardFileType
        {
            /// <summary>
            /// Administration data. This file contains the encrypted 64 byte administration key.
            /// </summary>
            Admin = 0, 

            /// <summary>
            /// Template data. This file contains the user defined template data to be stored on the card.
            /// </summary>
            Template = 1
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public CardFileLocal()
        {
            // Keys is left null here and in the other constructor, so callers must set it before
            // adding keys.
            FileCardLayoutId = Guid.Empty;
            // CreatedOn and ModifiedOn are not set by either constructor and stay at
            // DateTime.MinValue until assigned.
            CardFileId = Guid.Empty;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cardLayoutId">unique identifier for the card layout this card file belongs to</param>
        /// <param name="fileStart">file start address</param>
        /// <param name="fileSize">file size</param>
        public CardFileLocal(Guid cardLayoutId, int fileStart, int fileSize)
        {
            CardFileId = Guid.Empty;
            FileCardLayoutId = cardLayoutId;
            // The start and size are stored without any check against the card size or other
            // files.
            FileStart = fileStart;
            FileSize = fileSize;
        }

        /// <summary>
        /// Unique identifier for the card layout this card file belongs to
        /// </summary>
        public Guid FileCardLayoutId { get; set; }

        /// <summary>
        /// Unique identifier for this card file
        /// </summary>
        public Guid CardFileId { get; set; }

        /// <summary>
        /// Card file type
        /// </summary>
        public CardFileType FileType { get; set; }

        /// <summary>
        /// Card file start address
        /// </summary>
        public int FileStart { get; set; }

        /// <summary>
        /// Card file size
        /// </summary>
        public int FileSize { get; set; }

        /// <summary>
        /// List of keys associated with this card file
        /// </summary>
        public List<CardFileKeyLocal> Keys {get; set;}

        /// <summary>
        /// Date and Time card file object was created in UTC time
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Date and Time card file object was modified in UTC time
        /// </summary>
        public DateTime ModifiedOn { get; set; }
    }
}
