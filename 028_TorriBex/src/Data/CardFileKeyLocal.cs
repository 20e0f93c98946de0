using System;

namespace TorriBex.Data
{
    /// <summary>
    /// Local database card file key
    /// </summary>
    public class CardFileKeyLocal
    {
        /// <summary>
        /// Enumeration representing the key designation
        /// </summary>
        public enum CardFileKeyDesignation
        {
            /// <summary>
            /// Key A
            /// </summary>
            A,
            /// <summary>
            /// Key B
            /// </summary>
            B
        }

        /// <summary>
        /// Constant representing the key permissions
        /// </summary>
        [Flags()]
        public enum CardFileKeyPermissions
        {
            /// <summary>
            /// No permission
            /// </summary>
            None = 0,
            /// <summary>
            /// Read only permission
            /// </summary>
            Read = 1,
            /// <summary>
            /// Write only permission
            /// </summary>
            Write = 2,
            /// <summary>
            /// Both read and write permissions
            /// </summary>
            Both = Read | Write
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public CardFileKeyLocal()
        {
            // Guid.Empty marks an identifier that has not yet been assigned.
            CardFileKeyId = Guid.Empty;
            CardFileId = Guid.Empty;
            // Both timestamps are taken from two separate UtcNow reads, so they can differ very
            // slightly.
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cardFileId">unique identifier for the card file this key belongs to</param>
        /// <param name="value">key value</param>
        /// <param name="designation">key designation: A or B</param>
        /// <param name="permissions">key permissions</param>
        public CardFileKeyLocal(System.Guid cardFileId, byte[] value, CardFileKeyDesignation designation, CardFileKeyPermissions permissions)
        {
            CardFileKeyId = Guid.Empty;
            CardFileId = cardFileId;
            // The array is stored as given, so later changes by the caller to the buffer change
            // this key.
            KeyValue = value;
            KeyDesignation = designation;
            KeyPermissions = permissions;
            // This constructor always marks the key as protected; use the overload with
            // isProtected to choose.
            Protected = true;
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="cardFileId">unique identifier for the card file this key belongs to</param>
        /// <param name="value">key value</param>
        /// <param name="designation">key designation: A or B</param>
        /// <param name="permissions">key permissions</param>
        /// <param name="isProtected">whether the key is protected</param>
        public CardFileKeyLocal(System.Guid cardFileId, byte[] value, CardFileKeyDesignation designation, CardFileKeyPermissions permissions, bool isProtected)
        {
            CardFileKeyId = Guid.Empty;
            CardFileId = cardFileId;
            KeyValue = value;
            KeyDesignation = designation;
            KeyPermissions = permissions;
            Protected = isProtected;
            CreatedOn = DateTime.UtcNow;
            ModifiedOn = DateTime.UtcNow;
        }

        /// <summary>
        /// Unique identifier for this card file key
        /// </summary>
        public Guid CardFileKeyId { get; set; }

        /// <summary>
        /// Unique identifier for the card file this key belongs to
        /// </summary>
        public Guid CardFileId { get; set; }

        /// <summary>
        /// Key Value
        /// </summary>
        public byte[] KeyValue { get; set; }

        /// <summary>
        /// Key Designation
        /// </summary>
        public CardFileKeyDesignation KeyDesignation { get; set; }

        /// <summary>
        /// Key permissions
        /// </summary>
        public CardFileKeyPermissions KeyPermissions { get; set; }

        /// <summary>
        /// Whether key is protected
        /// </summary>
        public bool Protected { get; set; }

        /// <summary>
        /// Date and Time key was created in UTC time
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Date and Time key was modified in UTC time
        /// </summary>
        public DateTime ModifiedOn { get; set; }
    }
}
