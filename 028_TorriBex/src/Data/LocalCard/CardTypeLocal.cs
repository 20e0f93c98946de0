using System;

namespace TorriBex.Data.LocalCard
{
    /// <summary>
    /// Local database Smart Card Type
    /// </summary>
    public class CardTypeLocal
    {
        /// <summary>
        /// Unique identifier for this card type
        /// </summary>
        public Guid CardTypeId { get; set; }
        
        /// <summary>
        /// Card type name
        /// </summary>
        public string Name {get;set;}

        /// <summary>
        /// Card size in bytes
        /// </summary>
        public int Size {get;set;}
        
        /// <summary>
        /// Card block size in bytes
        /// </summary>
        public int BlockSize {get;set;}

        /// <summary>
        /// All members keep their default values: Guid.Empty, null name and zero sizes.
        /// </summary>
        public CardTypeLocal()
        {
        }
    }
}
